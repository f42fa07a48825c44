''' <summary>
''' Stand-in for the Jet OLE DB provider (System.Data.OleDb), for Linux under Mono, which
''' implements no OleDb. Here the files named by ServerDB and debug.mdb are SQLite databases:
''' the program's SQL is handed on to Mono.Data.Sqlite as written.
''' </summary>
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend ReadOnly Sqlite As New Mono.Data.Sqlite.SqliteConnection()

        ''' <summary>tgOpenDB's whole string: SQLite ignores the Provider and opens the Data Source.</summary>
        Public Property ConnectionString As String

        Public Sub Open()
            ' SQLite is native code, where a backslash does not separate folders.
            Sqlite.ConnectionString = ConnectionString.Replace("\", "/")
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandType As Data.CommandType
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(SqliteCommand().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As Mono.Data.Sqlite.SqliteCommand = SqliteCommand()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Parameters without a name, which SQLite binds to the "?" by position, as OleDb does.</summary>
        Private Function SqliteCommand() As Mono.Data.Sqlite.SqliteCommand
            Dim command As New Mono.Data.Sqlite.SqliteCommand(CommandText, Connection.Sqlite)
            For Each value As Object In Parameters
                command.Parameters.Add(New Mono.Data.Sqlite.SqliteParameter() With {.Value = value})
            Next
            Return command
        End Function
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        ''' <summary>OleDb binds by position, so the name is not kept.</summary>
        Public Sub AddWithValue(parameterName As String, value As Object)
            Add(value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As Common.DbDataReader

        Friend Sub New(reader As Common.DbDataReader)
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public Sub Close()
            reader.Close()
        End Sub
    End Class
End Namespace
