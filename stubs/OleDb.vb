' Stand-in for System.Data.OleDb with the Access database engine (Microsoft.ACE.OLEDB.12.0), which
' work on Windows only. It holds the members that wpi-lib calls and hands the SQL to SQLite through
' Microsoft.Data.Sqlite. A database file that does not exist yet is made from wpi.sql beside it.
Imports Microsoft.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String
        Public ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return Sqlite.State
            End Get
        End Property
        Friend Sqlite As SqliteConnection

        Public Sub Open()
            Dim Settings As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            ' Windows reads "\" as a path separator; so does this stand-in.
            Dim FileName As String = Settings("Data Source").ToString.Trim.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim IsNew As Boolean = Not IO.File.Exists(FileName)
            Sqlite = New SqliteConnection("Data Source=" & FileName & ";Pooling=False")
            Sqlite.Open()
            Sqlite.CreateFunction("now", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            If IsNew Then
                Using CMD = Sqlite.CreateCommand()
                    CMD.CommandText = IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(FileName)), "wpi.sql"))
                    CMD.ExecuteNonQuery()
                End Using
            End If
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend Values As New List(Of Object)

        ' OLE DB binds by position: the name is not used.
        Public Sub AddWithValue(Name As String, Value As Object)
            Values.Add(Value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        ' Where parameters are given, each "?" placeholder becomes a numbered SQLite parameter, ?1 onwards.
        Private Function Prepare() As SqliteCommand
            Dim CMD = Connection.Sqlite.CreateCommand()
            Dim Parts = If(Parameters.Values.Count = 0, {CommandText}, CommandText.Split("?"c))
            CMD.CommandText = Parts(0)
            For i = 1 To Parts.Length - 1
                CMD.CommandText &= "?" & i & Parts(i)
                CMD.Parameters.AddWithValue("?" & i, If(Parameters.Values(i - 1), DBNull.Value))
            Next
            Return CMD
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Using CMD = Prepare()
                    Return CMD.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New OleDbException(ex)
            End Try
        End Function

        ' The rows are read into memory at once, so they stay readable after the command is disposed
        ' and hold no lock on the database.
        Public Function ExecuteReader(Behavior As CommandBehavior) As OleDbDataReader
            Dim Reader As New OleDbDataReader
            Try
                Using CMD = Prepare(), DR = CMD.ExecuteReader()
                    While DR.Read()
                        Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i = 0 To DR.FieldCount - 1
                            Row(DR.GetName(i)) = DR.GetValue(i)
                        Next
                        Reader.Rows.Add(Row)
                    End While
                End Using
            Catch ex As SqliteException
                Throw New OleDbException(ex)
            End Try
            If Behavior = CommandBehavior.CloseConnection Then Connection.Close()
            Return Reader
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Friend Rows As New List(Of Dictionary(Of String, Object))
        Private Position As Integer = -1

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Rows.Count > 0
            End Get
        End Property

        Public Function Read() As Boolean
            Position += 1
            Return Position < Rows.Count
        End Function

        Default Public ReadOnly Property Item(Name As String) As Object
            Get
                Return Rows(Position)(Name)
            End Get
        End Property

        ' The rows are held in memory: no connection is left to close.
        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbException
        Inherits Exception

        ' A unique-key failure is told as Access tells it, in words that name "duplicate values".
        Friend Sub New(ex As SqliteException)
            MyBase.New(If(ex.SqliteExtendedErrorCode = SQLitePCL.raw.SQLITE_CONSTRAINT_UNIQUE,
                          "The changes you requested to the table were not successful because they would create duplicate values in the index.",
                          ex.Message))
        End Sub
    End Class

End Namespace
