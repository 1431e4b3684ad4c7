' The database that 007's and 010's day counting reads through the DAO stand-in: a SQLite file
' with unterbrechungen(patientid, datum), made through Mono's SQLite provider.
Imports System.Data

Friend Module InterruptionDatabase

    ''' <summary>Creates the file with one row per (patient, ISO date).</summary>
    Friend Function Create(ByVal file As String, ParamArray rows As Tuple(Of Integer, String)()) As String
        Dim connectionType As Type = Type.GetType("Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756", True)
        Using connection As IDbConnection = CType(Activator.CreateInstance(connectionType, "Data Source=" & file), IDbConnection)
            connection.Open()
            Using createTable As IDbCommand = connection.CreateCommand()
                createTable.CommandText = "create table unterbrechungen(patientid integer, datum datetime)"
                createTable.ExecuteNonQuery()
            End Using
            For Each row In rows
                Using insert As IDbCommand = connection.CreateCommand()
                    insert.CommandText = "insert into unterbrechungen (patientid, datum) values (@id, @datum)"
                    For Each value In {Tuple.Create("@id", CObj(row.Item1)), Tuple.Create("@datum", CObj(row.Item2))}
                        Dim parameter As IDbDataParameter = insert.CreateParameter()
                        parameter.ParameterName = value.Item1
                        parameter.Value = value.Item2
                        insert.Parameters.Add(parameter)
                    Next
                    insert.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return file
    End Function

End Module
