' Stand-in for System.Data.OleDb.OleDbCommand and its parameters, compiled into wd04 so that the
' pages bind to it: it runs the pages' Jet SQL on SQLite through Mono.Data.Sqlite.
Namespace Global.System.Data.OleDb

    Public Class OleDbCommand

        Friend ReadOnly Command As Mono.Data.Sqlite.SqliteCommand
        Private ReadOnly mParameters As OleDbParameterCollection

        Public Sub New(ByVal strQuery As String, ByVal objConnection As OleDbConnection)
            ' Jet's @@IDENTITY and SQLite's last_insert_rowid() both give the id that the
            ' connection inserted last.
            Command = New Mono.Data.Sqlite.SqliteCommand(strQuery.Replace("@@IDENTITY", "last_insert_rowid()"), objConnection.Connection)
            mParameters = New OleDbParameterCollection(Command)
        End Sub

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Command.ExecuteScalar()
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader(behavior))
        End Function

    End Class

    Public Class OleDbParameterCollection

        Private ReadOnly mCommand As Mono.Data.Sqlite.SqliteCommand

        Friend Sub New(ByVal objCommand As Mono.Data.Sqlite.SqliteCommand)
            mCommand = objCommand
        End Sub

        Public Sub Add(ByVal strName As String, ByVal objValue As Object)
            mCommand.Parameters.AddWithValue(strName, objValue)
        End Sub

    End Class

End Namespace
