' Stand-in for ADOX (ADO Extensions for DDL: Catalog, Tables, Columns, Keys, Views, Procedures)
' over a Jet file, as DataUtil.GetDatabaseVersion uses it. The file is a SQLite database reached
' through an ADODB.Connection; saved queries are the rows of its table _Procedures
' (Name, CommandText), which is not listed among the tables.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.ADOX

    Friend Enum DataTypeEnum
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adUnsignedTinyInt = 17
        adGUID = 72
        adWChar = 130
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Friend Enum ColumnAttributesEnum
        adColFixed = 1
        adColNullable = 2
    End Enum

    Friend Enum KeyTypeEnum
        adKeyPrimary = 1
        adKeyForeign = 2
        adKeyUnique = 3
    End Enum

    Friend Class Catalog
        Private mConnection As ADODB.Connection

        Public Property ActiveConnection() As Object
            Get
                Return mConnection
            End Get
            Set(ByVal value As Object)
                ' Only an ADODB.Connection object can be set here; a connection string, which ADOX
                ' accepts and opens itself, fails this cast with an InvalidCastException.
                mConnection = CType(value, ADODB.Connection)
            End Set
        End Property

        ''' <summary>
        ''' Read afresh on each call, so they show the changes made so far.
        ''' </summary>
        Public ReadOnly Property Tables() As Tables
            Get
                Return New Tables(Me)
            End Get
        End Property

        Public ReadOnly Property Views() As Views
            Get
                Return New Views(Me)
            End Get
        End Property

        Public ReadOnly Property Procedures() As Procedures
            Get
                Return New Procedures(Me)
            End Get
        End Property

        Friend Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
            Using c As SqliteCommand = Command(sql, values)
                c.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' All rows of a query, read to the end so that no reader keeps the file locked.
        ''' </summary>
        Friend Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Object())
            Dim rows As New List(Of Object())
            Using c As SqliteCommand = Command(sql, values), r As SqliteDataReader = c.ExecuteReader()
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Function

        Private Function Command(ByVal sql As String, ByVal values() As Object) As SqliteCommand
            Dim c As SqliteCommand = mConnection.Sqlite.CreateCommand()
            c.CommandText = sql
            For Each v As Object In values
                c.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            Return c
        End Function

        Friend Shared Function Quote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function
    End Class

    Friend MustInherit Class NamedItem
        Public Property Name() As String
    End Class

    ''' <summary>
    ''' An ADOX collection: items by name (ignoring case) or by index.
    ''' </summary>
    Friend Class Items(Of T As NamedItem)
        Implements IEnumerable

        Protected ReadOnly mItems As New List(Of T)

        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                ' A number past the end throws ArgumentOutOfRangeException from the list, and a
                ' missing name throws ArgumentException below, where ADOX raises a COM error for
                ' both.
                If Not TypeOf Index Is String Then Return mItems(CInt(Index))
                Dim found As T = mItems.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                Return found
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Friend Class Tables
        Inherits Items(Of Table)

        Private ReadOnly mCatalog As Catalog

        Friend Sub New(ByVal catalog As Catalog)
            mCatalog = catalog
            ' As in Jet, views are listed too, with the Type "VIEW".
            For Each r As Object() In catalog.Query("SELECT name, UPPER(type) FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name <> '_Procedures'")
                mItems.Add(New Table With {.Name = CStr(r(0)), .Type = CStr(r(1)), .Catalog = catalog})
            Next
        End Sub

        ''' <summary>
        ''' Creates the table with its columns and keys; as in Jet, a foreign key needs its related table.
        ''' </summary>
        Public Sub Append(ByVal Item As Object)
            Dim t As Table = CType(Item, Table)
            Dim parts As New List(Of String)
            For Each c As Column In t.Columns
                parts.Add(c.Definition())
            Next
            For Each k As Key In t.Keys
                Dim names As New List(Of String)
                For Each c As Column In k.Columns
                    names.Add(Catalog.Quote(c.Name))
                Next
                ' An AutoIncrement column is already declared the primary key.
                If k.Type = KeyTypeEnum.adKeyPrimary AndAlso names.Count = 1 AndAlso t.Columns(k.Columns(0).Name).AutoIncrement Then Continue For
                If k.Type = KeyTypeEnum.adKeyForeign Then
                    If k.RelatedTable = "" Then Throw New ArgumentException("The foreign key " & k.Name & " names no related table.")
                    Dim related As New List(Of String)
                    For Each c As Column In k.Columns
                        related.Add(Catalog.Quote(c.RelatedColumn))
                    Next
                    parts.Add("CONSTRAINT " & Catalog.Quote(k.Name) & " FOREIGN KEY (" & String.Join(", ", names) & ") REFERENCES " & Catalog.Quote(k.RelatedTable) & " (" & String.Join(", ", related) & ")")
                    Continue For
                End If
                parts.Add("CONSTRAINT " & Catalog.Quote(k.Name) & If(k.Type = KeyTypeEnum.adKeyUnique, " UNIQUE (", " PRIMARY KEY (") & String.Join(", ", names) & ")")
            Next
            mCatalog.Execute("CREATE TABLE " & Catalog.Quote(t.Name) & " (" & String.Join(", ", parts) & ")")
            t.Catalog = mCatalog
            mItems.Add(t)
        End Sub
    End Class

    Friend Class Table
        Inherits NamedItem

        Friend Catalog As Catalog
        Public Property Type() As String = "TABLE"
        Private mColumns As Columns
        Private mKeys As Keys

        Public ReadOnly Property Columns() As Columns
            Get
                If mColumns Is Nothing Then Load()
                Return mColumns
            End Get
        End Property

        Public ReadOnly Property Keys() As Keys
            Get
                If mKeys Is Nothing Then Load()
                Return mKeys
            End Get
        End Property

        ''' <summary>
        ''' Reads the columns, the primary key, the unique indexes and the foreign keys of a table in the file.
        ''' </summary>
        Private Sub Load()
            mColumns = New Columns(Me)
            mKeys = New Keys
            If Catalog Is Nothing Then Return
            Dim q As String = Catalog.Quote(Name)
            Dim autoIncrement As Boolean = CStr(Catalog.Query("SELECT sql FROM sqlite_master WHERE name = ?", Name)(0)(0)).ToUpperInvariant().Contains("AUTOINCREMENT")
            ' The primary key is always read back as PrimaryKey, whatever name it was given in
            ' Tables.Append, since SQLite keeps no name for it; ADOX keeps the key's own name.
            Dim primary As New Key With {.Name = "PrimaryKey", .Type = KeyTypeEnum.adKeyPrimary}
            ' table_info: cid, name, type, notnull, dflt_value, pk
            For Each r As Object() In Catalog.Query("PRAGMA table_info(" & q & ")")
                Dim c As Column = Column.FromDeclaredType(CStr(r(1)), CStr(r(2)))
                If CLng(r(3)) = 0 Then c.Attributes = ColumnAttributesEnum.adColNullable
                If CLng(r(5)) > 0 Then
                    primary.Columns.Append(c.Name)
                    c.Properties("AutoIncrement").Value = autoIncrement
                End If
                mColumns.Add(c)
            Next
            If primary.Columns.Count > 0 Then mKeys.Add(primary)
            ' index_list: seq, name, unique, origin, partial
            For Each r As Object() In Catalog.Query("PRAGMA index_list(" & q & ")")
                If CLng(r(2)) = 0 OrElse CStr(r(3)) = "pk" Then Continue For
                ' A UNIQUE constraint comes back under the automatic index name SQLite gives it
                ' (sqlite_autoindex_ and the table), not the key name given in Tables.Append,
                ' unlike ADOX.
                Dim k As New Key With {.Name = CStr(r(1)), .Type = KeyTypeEnum.adKeyUnique}
                For Each i As Object() In Catalog.Query("PRAGMA index_info(" & Catalog.Quote(CStr(r(1))) & ")")
                    k.Columns.Append(CStr(i(2)))
                Next
                mKeys.Add(k)
            Next
            ' foreign_key_list: id, seq, table, from, to, ...
            For Each r As Object() In Catalog.Query("PRAGMA foreign_key_list(" & q & ")")
                ' SQLite's foreign_key_list keeps no constraint name, so each foreign key is named
                ' after its table plus _FK and its id here. Rows with seq above 0 add further
                ' columns to the key made at seq 0.
                If CLng(r(1)) = 0 Then mKeys.Add(New Key With {.Name = Name & "_FK" & CStr(r(0)), .Type = KeyTypeEnum.adKeyForeign, .RelatedTable = CStr(r(2))})
                Dim k As Key = mKeys(Name & "_FK" & CStr(r(0)))
                k.Columns.Append(CStr(r(3)))
                k.Columns(CStr(r(3))).RelatedColumn = Convert.ToString(r(4))
            Next
        End Sub
    End Class

    Friend Class Columns
        Inherits Items(Of Column)

        Private ReadOnly mTable As Table

        Friend Sub New(ByVal table As Table)
            mTable = table
        End Sub

        Friend Sub Add(ByVal c As Column)
            mItems.Add(c)
        End Sub

        ''' <summary>
        ''' Adds a column, or a column name to a key. On a table already in the file the column
        ''' is added there at once; given a Column, its own type is kept.
        ''' </summary>
        Public Sub Append(ByVal Item As Object, Optional ByVal Type As DataTypeEnum = DataTypeEnum.adVarWChar, Optional ByVal DefinedSize As Integer = 0)
            Dim c As Column = TryCast(Item, Column)
            If c Is Nothing Then c = New Column With {.Name = CStr(Item), .Type = Type, .DefinedSize = DefinedSize}
            If mTable IsNot Nothing AndAlso mTable.Catalog IsNot Nothing Then
                mTable.Catalog.Execute("ALTER TABLE " & Catalog.Quote(mTable.Name) & " ADD COLUMN " & c.Definition())
            End If
            mItems.Add(c)
        End Sub
    End Class

    Friend Class Column
        Inherits NamedItem

        Public Property Attributes() As ColumnAttributesEnum
        Public Property DefinedSize() As Integer
        Public Property NumericScale() As Byte
        Public Property Precision() As Integer
        Public Property Type() As DataTypeEnum = DataTypeEnum.adVarWChar
        ''' <summary>
        ''' Stored but never read: Properties below works whether or not it is set, whereas ADOX
        ''' needs ParentCatalog set before a new column's provider properties can be reached.
        ''' </summary>
        Public Property ParentCatalog() As Catalog
        Public Property RelatedColumn() As String = ""
        Public ReadOnly Property Properties() As New Properties

        Friend ReadOnly Property AutoIncrement() As Boolean
            Get
                Return CBool(Properties("AutoIncrement").Value)
            End Get
        End Property

        Friend Shared Function FromDeclaredType(ByVal name As String, ByVal declared As String) As Column
            Dim m As Match = Regex.Match(declared, "^\s*(\w*)\s*(?:\(\s*(\d+))?")
            Dim c As New Column With {.Name = name}
            If m.Groups(2).Success Then c.DefinedSize = CInt(m.Groups(2).Value)
            Select Case m.Groups(1).Value.ToUpperInvariant()
                Case "INTEGER", "INT", "LONG", "COUNTER" : c.Type = DataTypeEnum.adInteger
                Case "SMALLINT", "SHORT" : c.Type = DataTypeEnum.adSmallInt
                Case "TINYINT", "BYTE" : c.Type = DataTypeEnum.adUnsignedTinyInt
                Case "REAL", "SINGLE" : c.Type = DataTypeEnum.adSingle
                Case "DOUBLE", "FLOAT" : c.Type = DataTypeEnum.adDouble
                Case "CURRENCY", "MONEY" : c.Type = DataTypeEnum.adCurrency
                Case "DATETIME", "DATE" : c.Type = DataTypeEnum.adDate
                Case "BIT", "BOOLEAN", "YESNO" : c.Type = DataTypeEnum.adBoolean
                Case "GUID" : c.Type = DataTypeEnum.adGUID
                Case "CHAR" : c.Type = DataTypeEnum.adWChar
                Case Else : c.Type = If(c.DefinedSize > 0, DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar)
            End Select
            Return c
        End Function

        ''' <summary>
        ''' The column as SQLite declares it. Columns are left nullable: SQLite adds a NOT NULL
        ''' column to a table only with a default, and no default is carried here.
        ''' </summary>
        Friend Function Definition() As String
            If AutoIncrement Then Return Catalog.Quote(Name) & " INTEGER PRIMARY KEY AUTOINCREMENT"
            Dim size As Integer = If(DefinedSize > 0, DefinedSize, 255)
            Select Case Type
                Case DataTypeEnum.adInteger : Return Catalog.Quote(Name) & " INTEGER"
                Case DataTypeEnum.adSmallInt : Return Catalog.Quote(Name) & " SMALLINT"
                Case DataTypeEnum.adUnsignedTinyInt : Return Catalog.Quote(Name) & " TINYINT"
                Case DataTypeEnum.adSingle : Return Catalog.Quote(Name) & " REAL"
                Case DataTypeEnum.adDouble : Return Catalog.Quote(Name) & " DOUBLE"
                Case DataTypeEnum.adCurrency : Return Catalog.Quote(Name) & " CURRENCY"
                Case DataTypeEnum.adDate : Return Catalog.Quote(Name) & " DATETIME"
                Case DataTypeEnum.adBoolean : Return Catalog.Quote(Name) & " BIT"
                Case DataTypeEnum.adGUID : Return Catalog.Quote(Name) & " GUID"
                Case DataTypeEnum.adWChar : Return Catalog.Quote(Name) & " CHAR(" & size & ")"
                Case DataTypeEnum.adLongVarWChar : Return Catalog.Quote(Name) & " TEXT"
                Case Else : Return Catalog.Quote(Name) & " TEXT(" & size & ")"
            End Select
        End Function
    End Class

    ''' <summary>
    ''' The provider properties of a column: AutoIncrement, Seed and Increment. SQLite's
    ''' AUTOINCREMENT always starts at 1 and steps by 1.
    ''' </summary>
    Friend Class Properties
        Private ReadOnly mItems As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase) From {
            {"AutoIncrement", New [Property] With {.Value = False}},
            {"Seed", New [Property] With {.Value = 1}},
            {"Increment", New [Property] With {.Value = 1}}}

        ''' <summary>
        ''' Only the three names above exist; any other name throws KeyNotFoundException here, where
        ''' ADOX has many more provider properties and raises a COM error for an unknown one.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As [Property]
            Get
                Return mItems(Name)
            End Get
        End Property
    End Class

    Friend Class [Property]
        Public Property Value() As Object
    End Class

    Friend Class Keys
        Inherits Items(Of Key)

        Friend Sub Add(ByVal k As Key)
            mItems.Add(k)
        End Sub

        ''' <summary>
        ''' Keys are only added to a new table, which is created with them.
        ''' </summary>
        Public Sub Append(ByVal Item As Object)
            ' This takes only a Key object, while ADOX also takes Type, Column, RelatedTable and
            ' RelatedColumn arguments. On a table already in the file, the key is only kept in
            ' memory here; ADOX creates it at once.
            mItems.Add(CType(Item, Key))
        End Sub
    End Class

    Friend Class Key
        Inherits NamedItem

        Public Property Type() As KeyTypeEnum = KeyTypeEnum.adKeyPrimary
        Public Property RelatedTable() As String = ""
        Public ReadOnly Property Columns() As New Columns(Nothing)
    End Class

    Friend Class Views
        Inherits Items(Of View)

        Private ReadOnly mCatalog As Catalog

        Friend Sub New(ByVal catalog As Catalog)
            mCatalog = catalog
            For Each r As Object() In catalog.Query("SELECT name, sql FROM sqlite_master WHERE type = 'view'")
                Dim text As String = Regex.Match(CStr(r(1)), "^\s*CREATE\s+VIEW\s+.+?\s+AS\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
                mItems.Add(New View With {.Name = CStr(r(0)), .Command = New ADODB.Command With {.CommandText = text}})
            Next
        End Sub

        Public Sub Delete(ByVal Item As Object)
            Dim v As View = Me(Item)
            mCatalog.Execute("DROP VIEW " & Catalog.Quote(v.Name))
            mItems.Remove(v)
        End Sub

        Public Sub Append(ByVal Name As String, ByVal Command As Object)
            mCatalog.Execute("CREATE VIEW " & Catalog.Quote(Name) & " AS " & CType(Command, ADODB.Command).CommandText)
            mItems.Add(New View With {.Name = Name, .Command = CType(Command, ADODB.Command)})
        End Sub
    End Class

    Friend Class View
        Inherits NamedItem

        Public Property Command() As ADODB.Command
    End Class

    Friend Class Procedures
        Inherits Items(Of Procedure)

        Private ReadOnly mCatalog As Catalog

        Friend Sub New(ByVal catalog As Catalog)
            mCatalog = catalog
            If catalog.Query("SELECT name FROM sqlite_master WHERE name = '_Procedures'").Count = 0 Then Return
            For Each r As Object() In catalog.Query("SELECT Name, CommandText FROM _Procedures")
                mItems.Add(New Procedure With {.Name = CStr(r(0)), .Command = New ADODB.Command With {.CommandText = CStr(r(1))}})
            Next
        End Sub

        Public Sub Delete(ByVal Item As Object)
            Dim p As Procedure = Me(Item)
            mCatalog.Execute("DELETE FROM _Procedures WHERE Name = ?", p.Name)
            mItems.Remove(p)
        End Sub

        ''' <summary>
        ''' Saves the query, making the _Procedures table first if the file has none.
        ''' </summary>
        Public Sub Append(ByVal Name As String, ByVal Command As Object)
            mCatalog.Execute("CREATE TABLE IF NOT EXISTS _Procedures (Name TEXT(64) NOT NULL PRIMARY KEY COLLATE NOCASE, CommandText TEXT NOT NULL)")
            ' Because Name is the primary key with NOCASE collation, a second query whose name
            ' differs only in case fails here with a SqliteException, not with ADOX's
            ' object-exists error.
            mCatalog.Execute("INSERT INTO _Procedures (Name, CommandText) VALUES (?, ?)", Name, CType(Command, ADODB.Command).CommandText)
            mItems.Add(New Procedure With {.Name = Name, .Command = CType(Command, ADODB.Command)})
        End Sub
    End Class

    Friend Class Procedure
        Inherits NamedItem

        Public Property Command() As ADODB.Command
    End Class

End Namespace
