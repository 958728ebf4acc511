' Stand-in for System.Data.OleDb.OleDbDataAdapter, compiled into wd04 so that the pages bind to it:
' it fills a DataSet from a SQLite query.
Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter

        Public Property SelectCommand() As OleDbCommand

        Public Function Fill(ByVal objDataSet As DataSet) As Integer
            Return New Mono.Data.Sqlite.SqliteDataAdapter(SelectCommand.Command).Fill(objDataSet)
        End Function

    End Class

End Namespace
