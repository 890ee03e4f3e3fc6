' Stand-in for System.Data.OleDb over the Access/Jet engine (OleDbConnection, OleDbCommand,
' OleDbParameter and its collection), as far as CustomerPricing uses them. The file named by
' "Data Source=" is a SQLite database reached through Mono.Data.Sqlite. Jet's forms in the given
' SQL (SELECT TOP n, @@Identity, SET Table.Column = ?) are turned into SQLite's, ? parameters are
' bound by position, and saved queries (CommandType.StoredProcedure) are read by name from the
' table _Procedures (Name, CommandText) in the same file.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Sqlite = New SqliteConnection(SqliteConnectionString(connectionString))
        End Sub

        ''' <summary>
        ''' Keeps only the Data Source of a Jet connection string; like Jet, a missing file fails.
        ''' </summary>
        Friend Shared Function SqliteConnectionString(ByVal connectionString As String) As String
            Dim path As String = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Return "Data Source=" & path.Trim() & ";Version=3;FailIfMissing=True"
        End Function

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function

    End Class

    Friend Class OleDbCommand
        Implements IDisposable

        Private mLast As SqliteCommand

        Public Property Connection() As OleDbConnection
        Public Property CommandType() As CommandType = CommandType.Text
        Public Property CommandText() As String = ""
        Public ReadOnly Property Parameters() As New OleDbParameterCollection

        Public Function ExecuteReader() As IDataReader
            Return Prepare().ExecuteReader()
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepare().ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Prepare().ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If mLast IsNot Nothing Then mLast.Dispose()
        End Sub

        ''' <summary>
        ''' Builds the SQLite command for the current text and parameters.
        ''' </summary>
        Private Function Prepare() As SqliteCommand
            Dim sql As String
            If CommandType = CommandType.StoredProcedure Then
                sql = SavedQuery(CommandText)
            Else
                sql = JetToSqlite(CommandText)
            End If
            Dispose()
            mLast = Connection.Sqlite.CreateCommand()
            mLast.CommandText = sql
            For Each p As OleDbParameter In Parameters
                mLast.Parameters.Add(New SqliteParameter With {.Value = p.Value})
            Next
            Return mLast
        End Function

        ''' <summary>
        ''' The text of a saved query; names are matched ignoring case, as Jet does.
        ''' </summary>
        Private Function SavedQuery(ByVal name As String) As String
            Using c As SqliteCommand = Connection.Sqlite.CreateCommand()
                c.CommandText = "SELECT CommandText FROM _Procedures WHERE Name = ? COLLATE NOCASE"
                c.Parameters.Add(New SqliteParameter With {.Value = name})
                Dim sql As Object = c.ExecuteScalar()
                If sql Is Nothing Then Throw New InvalidOperationException("The database engine cannot find the input table or query '" & name & "'.")
                Return CStr(sql)
            End Using
        End Function

        Private Shared Function JetToSqlite(ByVal sql As String) As String
            Dim m As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then sql = "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value
            sql = Regex.Replace(sql, "@@Identity", "last_insert_rowid()", RegexOptions.IgnoreCase)
            ' SQLite takes no table name before the columns of an UPDATE.
            m = Regex.Match(sql, "^\s*UPDATE\s+(\w+)\s", RegexOptions.IgnoreCase)
            If m.Success Then sql = Regex.Replace(sql, "\b" & m.Groups(1).Value & "\.", "", RegexOptions.IgnoreCase)
            Return sql
        End Function

    End Class

    Friend Class OleDbParameter
        Public Property ParameterName() As String
        Public Property Value() As Object

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Parameters in the order they were added; their names play no part in binding.
    ''' </summary>
    Friend Class OleDbParameterCollection
        Inherits Global.System.Collections.ObjectModel.Collection(Of OleDbParameter)

        Public Overloads Function Add(ByVal name As String, ByVal value As Object) As OleDbParameter
            Dim p As New OleDbParameter(name, value)
            Add(p)
            Return p
        End Function
    End Class

End Namespace
