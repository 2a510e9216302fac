' Stand-in for SQL Server's client (System.Data.SqlClient): there is no SQL Server here, so these
' classes, compiled into the site, hand the calls the code makes on to SQLite through
' Mono.Data.Sqlite. Only the members the code calls are declared.
Imports Mono.Data.Sqlite
Imports System.Text.RegularExpressions

Namespace Global.System.Data.SqlClient
    Public Class SqlConnection
        Implements IDisposable
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(connectionString As String)
            Inner = New SqliteConnection(connectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlParameterCollection
        ' As on SQL Server, names match without regard to case, with or without the @.
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub AddWithValue(parameterName As String, value As Object)
            Values("@" & parameterName.Trim().TrimStart("@"c)) = value
        End Sub
    End Class

    Public Class SqlCommand
        Public Property Connection As SqlConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As SqlConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Friend Function ToSqlite() As SqliteCommand
            ' SQL Server's "OUTPUT Inserted.col" (or "Inserted.col - 1") is SQLite's "RETURNING col"
            ' at the statement's end.
            Dim sql = CommandText
            Dim output = Regex.Match(sql, "\bOUTPUT\s+Inserted\.(\w+(\s*[-+]\s*\d+)?)", RegexOptions.IgnoreCase)
            If output.Success Then sql = sql.Remove(output.Index, output.Length) & " RETURNING " & output.Groups(1).Value
            Dim cmd As New SqliteCommand(sql, Connection.Inner)
            For Each p In Parameters.Values
                ' SQL Server sends no parameter whose value is Nothing, so the statement fails.
                If p.Value Is Nothing Then Throw New ArgumentException("The parameterized query expects the parameter '" & p.Key & "', which was not supplied.")
                cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
            Return cmd
        End Function

        ' A statement that writes and gives rows back runs in a transaction of its own that holds the
        ' write lock from its start: left to commit by itself, it may find the database busy after
        ' its rows were read, and Mono.Data.Sqlite would then run it again.
        Friend Function Run(Of T)(work As Func(Of SqliteCommand, T)) As T
            Using cmd = ToSqlite()
                If Not cmd.CommandText.Contains(" RETURNING ") Then Return work(cmd)
                Using transaction = Connection.Inner.BeginTransaction(False)
                    cmd.Transaction = transaction
                    Dim result = work(cmd)
                    transaction.Commit()
                    Return result
                End Using
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Return Run(Function(cmd) cmd.ExecuteScalar())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function(cmd) cmd.ExecuteNonQuery())
        End Function
    End Class

    Public Class SqlDataAdapter
        Public Property SelectCommand As SqlCommand

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As SqlCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Return SelectCommand.Run(Function(cmd) New SqliteDataAdapter(cmd).Fill(dataSet, srcTable))
        End Function

        Public Function Fill(dataTable As DataTable) As Integer
            Return SelectCommand.Run(Function(cmd) New SqliteDataAdapter(cmd).Fill(dataTable))
        End Function
    End Class
End Namespace
