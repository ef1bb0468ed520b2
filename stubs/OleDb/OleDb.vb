' Stand-in for the Jet OLE DB provider, which Mono does not have: only the members that renberix
' calls. A database file named by "Data Source=" holds the SQL text that builds it; Open runs that
' text in an in-memory SQLite database of Mono's Mono.Data.Sqlite, which then does all the work.
Imports System.IO

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Db As IDbConnection
        Private ReadOnly DbFile As String

        Public Sub New(ByVal connectionString As String)
            Const Key As String = "Data Source="
            DbFile = connectionString.Substring(connectionString.IndexOf(Key) + Key.Length)
            Db = CType(Activator.CreateInstance(Type.GetType("Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756", True), "Data Source=:memory:"), IDbConnection)
        End Sub

        Public Sub Open()
            Dim sql As String = File.ReadAllText(DbFile)
            Db.Open()
            Using build As IDbCommand = Db.CreateCommand()
                build.CommandText = sql
                build.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            Db.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Cmd As IDbCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Cmd = connection.Db.CreateCommand()
            Cmd.CommandText = sql
            Parameters = New OleDbParameterCollection(Cmd)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Cmd.ExecuteReader())
        End Function
    End Class

    ''' <summary>Values for the "?" placeholders, in their order.</summary>
    Public Class OleDbParameterCollection
        Private ReadOnly Cmd As IDbCommand

        Friend Sub New(ByVal command As IDbCommand)
            Cmd = command
        End Sub

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As Object
            Dim p As IDbDataParameter = Cmd.CreateParameter()
            p.Value = value
            Cmd.Parameters.Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Reader As IDataReader

        Friend Sub New(ByVal dataReader As IDataReader)
            Reader = dataReader
        End Sub

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property
    End Class

End Namespace
