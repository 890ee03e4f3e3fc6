' Stand-in for ADODB (ADO's Connection and Command) as DataUtil uses it to give ADOX catalogs a
' connection to a Jet file. The file named by "Data Source=" is a SQLite database opened through
' Mono.Data.Sqlite.
Imports Mono.Data.Sqlite

Namespace Global.ADODB

    Friend Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Friend Class Connection
        Friend Sqlite As SqliteConnection

        Public Sub Open(ByVal ConnectionString As String)
            Sqlite = New SqliteConnection(Global.System.Data.OleDb.OleDbConnection.SqliteConnectionString(ConnectionString))
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Dispose()
            Sqlite = Nothing
        End Sub

        Public ReadOnly Property State() As ObjectStateEnum
            Get
                If Sqlite Is Nothing Then Return ObjectStateEnum.adStateClosed
                Return ObjectStateEnum.adStateOpen
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Only carries the SQL text of a view or saved query.
    ''' </summary>
    Friend Class Command
        Public Property CommandText() As String
    End Class

End Namespace
