' Stand-in for DAO, the Access database engine (COM), which Mono can't load. It holds only the
' members 007_OBNOLOR and 010_MCEXT call and hands them on to SQLite (Mono.Data.Sqlite): the
' database file is a SQLite file. A recordset is read whole when it is opened and, as DAO's dynaset,
' counts in RecordCount only the rows visited so far.
Imports System.IO
Imports Mono.Data.Sqlite

Public Class DBEngine

    ''' <summary>Opens an existing database file; a missing file is an error, as in DAO.</summary>
    Public Function OpenDatabase(ByVal Name As String) As Database
        If Not File.Exists(Name) Then Throw New FileNotFoundException("Die Datei '" & Name & "' wurde nicht gefunden.", Name)
        Dim connection As New SqliteConnection("Data Source=" & Name & ";FailIfMissing=True")
        connection.Open()
        Return New Database(connection)
    End Function

    ''' <summary>Writes a compacted copy of SrcName to DstName, which must not exist yet.</summary>
    Public Sub CompactDatabase(ByVal SrcName As String, ByVal DstName As String)
        If Not File.Exists(SrcName) Then Throw New FileNotFoundException("Die Datei '" & SrcName & "' wurde nicht gefunden.", SrcName)
        If File.Exists(DstName) Then Throw New IOException("Die Datei '" & DstName & "' ist bereits vorhanden.")
        Using connection As New SqliteConnection("Data Source=" & SrcName & ";FailIfMissing=True")
            connection.Open()
            Using command As New SqliteCommand("VACUUM INTO @target", connection)
                command.Parameters.AddWithValue("@target", DstName)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class

Public Class Database
    Private _connection As SqliteConnection

    Friend Sub New(ByVal connection As SqliteConnection)
        _connection = connection
    End Sub

    Public Function OpenRecordset(ByVal Name As String) As Recordset
        Using command As New SqliteCommand(Name, _connection)
            Using reader As SqliteDataReader = command.ExecuteReader()
                Dim names As New List(Of String)
                For i As Integer = 0 To reader.FieldCount - 1
                    names.Add(reader.GetName(i))
                Next
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
                Return New Recordset(names, rows)
            End Using
        End Using
    End Function

    Public Sub Close()
        If _connection IsNot Nothing Then _connection.Dispose()
        _connection = Nothing
    End Sub
End Class

Public Class Recordset
    Private ReadOnly _names As List(Of String)
    Private _rows As List(Of Object())
    Private _position As Integer
    Private _visited As Integer

    Friend Sub New(ByVal names As List(Of String), ByVal rows As List(Of Object()))
        _names = names
        _rows = rows
        If rows.Count > 0 Then _visited = 1
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return _position >= _rows.Count
        End Get
    End Property

    ''' <summary>The rows visited so far (DAO counts a dynaset's rows only as far as it has read).</summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            Return _visited
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            If _position < 0 OrElse _position >= _rows.Count Then Throw NoCurrentRecord()
            Dim column As Integer
            If TypeOf Index Is String Then
                column = _names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If column < 0 Then Throw New IndexOutOfRangeException("Element in dieser Auflistung nicht gefunden: " & CStr(Index))
            Else
                column = CInt(Index)
            End If
            Return New Field(_rows(_position)(column))
        End Get
    End Property

    Public Sub MoveFirst()
        If _rows.Count = 0 Then Throw NoCurrentRecord()
        MoveTo(0)
    End Sub

    Public Sub MoveNext()
        If EOF Then Throw NoCurrentRecord()
        MoveTo(_position + 1)
    End Sub

    Public Sub MoveLast(Optional ByVal Options As Integer = 0)
        If _rows.Count = 0 Then Throw NoCurrentRecord()
        MoveTo(_rows.Count - 1)
    End Sub

    Public Sub Close()
        _rows = New List(Of Object())
        _position = 0
    End Sub

    Private Sub MoveTo(ByVal position As Integer)
        _position = position
        If position < _rows.Count Then _visited = Math.Max(_visited, position + 1)
    End Sub

    Private Shared Function NoCurrentRecord() As Exception
        Return New InvalidOperationException("Kein aktueller Datensatz.")
    End Function
End Class

Public Class Field
    Private ReadOnly _value As Object

    Friend Sub New(ByVal value As Object)
        _value = value
    End Sub

    Public ReadOnly Property Value As Object
        Get
            Return _value
        End Get
    End Property
End Class
