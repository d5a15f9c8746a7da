' Wraps OleDb access to a database file: CS builds an ACE OLE DB connection string, GetDataReader
' runs a query and returns a reader, and SetData runs a command without results. Both open the
' connection when it is closed and bind Values to ? placeholders by position. Errors are printed
' to the console: GetDataReader then returns Nothing, and SetData rethrows only duplicate-key
' errors.
Imports System.Data.OleDb
Public Class db
    Function CS(ByVal Filename As String) As String
        Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Filename & "; Persist Security Info=False;"
    End Function
    Function GetDataReader(ByVal CONN As OleDbConnection, ByVal Q As String, ByVal ParamArray Values() As Object) As OleDbDataReader
        Dim CMD As New OleDbCommand
        Try
            If CONN.State = ConnectionState.Closed Then
                CONN.Open()
            End If
            Try
                CMD.Connection = CONN
                CMD.CommandText = Q
                For Each V In Values
                    CMD.Parameters.AddWithValue("?", V)
                Next
                ' With CloseConnection, closing the returned reader also closes CONN, so the
                ' caller must close the reader. The Finally block still disposes CMD after this
                ' Return.
                Return CMD.ExecuteReader(CommandBehavior.CloseConnection)
            Catch OldbEx As OleDb.OleDbException
                Console.WriteLine(OldbEx.Message)
                CONN.Close()
                Return Nothing
            End Try
        Catch OldbEx As OleDb.OleDbException
            Console.WriteLine(OldbEx.Message)
            Return Nothing
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            CONN.Close()
            Return Nothing
        Finally
            Try
                CMD.Dispose()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End Try

    End Function
    ''' <summary>
    ''' Values, where given, fill the query's ? placeholders in order, as they do in GetDataReader.
    ''' </summary>
    Public Sub SetData(ByVal CONN As OleDbConnection, ByVal Q As String, ByVal ParamArray Values() As Object)
        Dim CMD As New OleDbCommand
        CMD.Connection = CONN
        CMD.CommandText = Q
        For Each V In Values
            CMD.Parameters.AddWithValue("?", V)
        Next
        Try
            If CONN.State = ConnectionState.Closed Then
                CONN.Open()
            End If
            CMD.ExecuteNonQuery()
        Catch OldbEx As OleDb.OleDbException
            ' Matched on the message text, ignoring case. Finally still closes the connection
            ' before the new exception leaves.
            If OldbEx.Message.ToLower.Contains("duplicate values") Then
                Throw New Exception("Duplicate entry detected.")
            End If
            Console.WriteLine(OldbEx.Message)
        Finally
            ' Closes CONN even when it was already open before the call.
            If CONN.State = ConnectionState.Open Then
                CONN.Close()
            End If
            CMD.Dispose()
            CMD = Nothing
        End Try
    End Sub
End Class
