' Stand-in for SQL Server behind System.Data.SqlClient (SqlConnection, SqlCommand, SqlTransaction,
' SqlDataAdapter and the parameter collection), as far as the CSLA classes use them. The file
' named by "Data Source=" is a SQLite database reached through Mono.Data.Sqlite, which takes the
' SQL these classes send as it is: @name parameters bound by name, batches read with NextResult.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection

        Friend ReadOnly Sqlite As SqliteConnection

        ''' <summary>
        ''' Keeps only the Data Source of the connection string; like SQL Server, a missing
        ''' database fails.
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            Dim path As String = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Sqlite = New SqliteConnection("Data Source=" & path.Trim() & ";Version=3;FailIfMissing=True")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Function CreateCommand() As SqlCommand
            Return New SqlCommand With {.Connection = Me}
        End Function

        Public Function BeginTransaction(ByVal iso As IsolationLevel) As SqlTransaction
            Return New SqlTransaction(Sqlite.BeginTransaction(iso))
        End Function

    End Class

    Public Class SqlTransaction

        Friend ReadOnly Sqlite As SqliteTransaction

        Friend Sub New(ByVal transaction As SqliteTransaction)
            Sqlite = transaction
        End Sub

        Public Sub Commit()
            Sqlite.Commit()
        End Sub

        Public Sub Rollback()
            Sqlite.Rollback()
        End Sub

    End Class

    ''' <summary>
    ''' Each execution builds a new SQLite command from the current text, transaction and
    ''' parameters, so a command can be run again after Dispose, as SqlCommand can.
    ''' </summary>
    Public Class SqlCommand
        Implements IDisposable

        Private mLast As SqliteCommand

        Public Property Connection() As SqlConnection
        Public Property Transaction() As SqlTransaction
        Public Property CommandText() As String = ""
        Public ReadOnly Property Parameters() As New SqlParameterCollection

        Public Function ExecuteReader() As IDataReader
            Return Prepare().ExecuteReader()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Prepare().ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If mLast IsNot Nothing Then mLast.Dispose()
        End Sub

        Friend Function Prepare() As SqliteCommand
            Dispose()
            mLast = Connection.Sqlite.CreateCommand()
            mLast.CommandText = CommandText
            If Transaction IsNot Nothing Then mLast.Transaction = Transaction.Sqlite
            For Each p As SqliteParameter In Parameters
                mLast.Parameters.AddWithValue(p.ParameterName, p.Value)
            Next
            Return mLast
        End Function

    End Class

    Public Class SqlParameterCollection
        Inherits Global.System.Collections.ObjectModel.Collection(Of SqliteParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqliteParameter
            Dim p As New SqliteParameter(parameterName, value)
            Add(p)
            Return p
        End Function
    End Class

    Public Class SqlDataAdapter

        Private ReadOnly mSelectCommand As SqlCommand

        Public Sub New(ByVal selectCommand As SqlCommand)
            mSelectCommand = selectCommand
        End Sub

        ''' <summary>
        ''' Adds the rows read to a table of the data set and returns their count.
        ''' </summary>
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using adapter As New SqliteDataAdapter(mSelectCommand.Prepare())
                Return adapter.Fill(dataSet)
            End Using
        End Function

    End Class

End Namespace
