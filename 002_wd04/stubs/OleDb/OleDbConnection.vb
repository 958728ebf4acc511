' Stand-in for System.Data.OleDb.OleDbConnection, compiled into wd04 so that the pages bind to it:
' Access (Jet) can't be reached on Linux, so the connection string opens a SQLite database through
' Mono.Data.Sqlite.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection

        Friend ReadOnly Connection As Mono.Data.Sqlite.SqliteConnection

        Public Sub New(ByVal strConnectionString As String)
            Connection = New Mono.Data.Sqlite.SqliteConnection(strConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

    End Class

End Namespace
