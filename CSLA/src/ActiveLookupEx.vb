#If Not Remoting Then
<Serializable()>
Public Class ActiveLookupEx
  Inherits ActiveNameValueList

#Region " Properties "

  ''' <summary>
  ''' Set, together with the two fields below, by DataPortal_Fetch only when the criteria carry a
  ''' non-empty BlankKey; otherwise all three keep these defaults.
  ''' </summary>
  Protected mHasBlank As Boolean = False
  Protected mBlankKey As String = ""
  Protected mBlankValue As String = ""

  ''' <summary>
  ''' True when the first list entry is the added blank pair rather than a row from the table.
  ''' </summary>
  Public ReadOnly Property HasBlank() As Boolean
    Get
      Return mHasBlank
    End Get
  End Property
  Public ReadOnly Property BlankKey() As String
    Get
      Return mBlankKey
    End Get
  End Property
  Public ReadOnly Property BlankValue() As String
    Get
      Return mBlankValue
    End Get
  End Property

#End Region

#Region " Public Methods "

  ''' <summary>
  ''' Builds a Criteria from explicit table and column names and runs the fetch through DataPortal;
  ''' the rows kept are those whose parent row's ParentValueColumn equals LookupName.
  ''' </summary>
  Public Shared Function FetchList(ByVal DataBaseName As String, ByVal TableName As String, ByVal NameColumn As String, ByVal ValueColumn As String, ByVal ParentRefColumn As String, ByVal ParentTableName As String, ByVal ParentNameColumn As String, ByVal ParentValueColumn As String, ByVal LookupName As String, Optional ByVal Sorted As Boolean = False, Optional ByVal BlankKey As String = "", Optional ByVal BlankValue As String = "") As ActiveLookupEx
    Return CType(DataPortal.Fetch(New Criteria(DataBaseName, LookupName, TableName, NameColumn, ValueColumn, ParentRefColumn, ParentTableName, ParentNameColumn, ParentValueColumn, BlankKey, BlankValue, Sorted)), ActiveLookupEx)
  End Function

  ''' <summary>
  ''' Same fetch with the default table and column set: Lookups (ID, Naziv) joined to LookupVrste on
  ''' VrstaID = ID and filtered by LookupVrste.Naziv.
  ''' </summary>
  Public Shared Function FetchList(ByVal DataBaseName As String, ByVal LookupName As String, Optional ByVal Sorted As Boolean = False, Optional ByVal BlankKey As String = "", Optional ByVal BlankValue As String = "") As ActiveLookupEx
    Return CType(DataPortal.Fetch(New Criteria(DataBaseName, LookupName, "Lookups", "ID", "Naziv", "VrstaID", "LookupVrste", "ID", "Naziv", BlankKey, BlankValue, Sorted)), ActiveLookupEx)
  End Function

#End Region

#Region " Portal methods "

  ''' <summary>
  ''' Carries every query setting to DataPortal_Fetch. The constructor defaults match the short
  ''' FetchList overload, and its parameter order (LookupName second, Sorted last) differs from the
  ''' long FetchList, which passes its arguments in constructor order.
  ''' </summary>
  <Serializable()> _
  Public Class Criteria

    Public DataBaseName As String = ""
    Public TableName As String = ""
    Public NameColumn As String = ""
    Public ValueColumn As String = ""
    Public ParentRefColumn As String = ""
    Public ParentTableName As String = ""
    Public ParentNameColumn As String = ""
    Public ParentValueColumn As String = ""
    Public LookupName As String = ""
    Public BlankKey As String = ""
    Public BlankValue As String = ""
    Public Sorted As Boolean = False

    Public Sub New(ByVal DataBaseName As String, ByVal LookupName As String, Optional ByVal TableName As String = "Lookups", Optional ByVal NameColumn As String = "ID", Optional ByVal ValueColumn As String = "Naziv", Optional ByVal ParentRefColumn As String = "VrstaID", Optional ByVal ParentTableName As String = "LookupVrste", Optional ByVal ParentNameColumn As String = "ID", Optional ByVal ParentValueColumn As String = "Naziv", Optional ByVal BlankKey As String = "", Optional ByVal BlankValue As String = "", Optional ByVal Sorted As Boolean = False)
      Me.DataBaseName = DataBaseName
      Me.TableName = TableName
      Me.NameColumn = NameColumn
      Me.ValueColumn = ValueColumn
      Me.ParentRefColumn = ParentRefColumn
      Me.ParentTableName = ParentTableName
      Me.ParentNameColumn = ParentNameColumn
      Me.ParentValueColumn = ParentValueColumn
      Me.LookupName = LookupName
      Me.Sorted = Sorted
      Me.BlankKey = BlankKey
      Me.BlankValue = BlankValue
    End Sub

  End Class

  ''' <summary>
  ''' Not public, so outside code gets instances through FetchList.
  ''' </summary>
  Protected Sub New()
  End Sub

  ''' <summary>
  ''' Serialization constructor that hands deserialization straight to the base list.
  ''' </summary>
  Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

  Protected Overrides Sub DataPortal_Fetch(ByVal Criteria As Object)
    Dim Crit As Criteria = CType(Criteria, Criteria)
    ' The blank pair is added before any rows, so it is always the first entry. An empty
    ' BlankValue is allowed, but an empty BlankKey means no blank entry.
    If Crit.BlankKey <> "" Then
      mHasBlank = True
      mBlankKey = Crit.BlankKey
      mBlankValue = Crit.BlankValue
      Add(Crit.BlankKey, Crit.BlankValue)
    End If
    Dim Connection As New System.Data.SqlClient.SqlConnection(DB(Crit.DataBaseName))
    Connection.Open()
    Try
      Dim CommandText As String
      Dim Command As System.Data.SqlClient.SqlCommand = Connection.CreateCommand
      Try
        ' With the defaults the text becomes: select L.ID, L.Naziv from Lookups L inner join
        ' LookupVrste P on (L.VrstaID = P.ID) where P.Naziv = @LookupName. Only table and column
        ' names are concatenated; the lookup name travels as a parameter.
        CommandText = "select L." & Crit.NameColumn & ", L." & Crit.ValueColumn & " "
        CommandText &= "from " & Crit.TableName & " L "
        CommandText &= "inner join " & Crit.ParentTableName & " P "
        CommandText &= "on (L." & Crit.ParentRefColumn & " = P." & Crit.ParentNameColumn & ") "
        CommandText &= "where P." & Crit.ParentValueColumn & " = @LookupName "
        ' Without Sorted the SQL has no order by, so entry order is whatever the server returns.
        If Crit.Sorted Then CommandText &= " order by L." & Crit.ValueColumn
        Command.CommandText = CommandText
        ' A Nothing LookupName is sent as an empty string, which matches only parent rows whose
        ' value column is empty.
        Command.Parameters.AddWithValue("@LookupName", If(Crit.LookupName, ""))
        Dim DR As New CSLA.Data.SafeDataReader(Command.ExecuteReader)
        Try
          While DR.Read
            ' Column 0 becomes the key and column 1 the value, both turned into strings with
            ' ToString, so numeric IDs arrive as text such as "7".
            Add(DR.GetValue(0).ToString, DR.GetValue(1).ToString)
          End While
        Finally
          ' Reader, command and connection are released in reverse order by the nested Finally
          ' blocks, even when the query or a read throws.
          DR.Close()
        End Try
      Finally
        Command.Dispose()
      End Try
    Finally
      Connection.Close()
    End Try
  End Sub

#End Region

End Class
#End If
