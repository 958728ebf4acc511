' Stand-in for System.Data.OleDb.OleDbDataReader, compiled into wd04 so that the pages bind to it:
' it reads the rows of a SQLite query, one at a time or bound to a DataGrid.
Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader
        Implements System.Collections.IEnumerable

        Private ReadOnly mReader As IDataReader

        Friend Sub New(ByVal objReader As IDataReader)
            mReader = objReader
        End Sub

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal strName As String) As Object
            Get
                Return mReader(strName)
            End Get
        End Property

        Public Sub Close()
            mReader.Close()
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' A DataGrid binds to the rows; the reader closes, with its connection, after the last.
            Return New Common.DbEnumerator(mReader, True)
        End Function

    End Class

End Namespace
