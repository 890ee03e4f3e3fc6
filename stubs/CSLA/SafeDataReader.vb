' Stands in for the CSLA-style framework's Data.SafeDataReader, written from its callers in this
' repository, not recalled from any published framework.

Namespace Data

  ''' <summary>
  ''' Wraps a data reader so that a DBNull column reads as "", 0, False, Guid.Empty, an empty
  ''' SmartDate or Nothing instead of throwing. Each typed getter also takes a column name.
  ''' </summary>
  Public Class SafeDataReader
    Implements IDataReader

    Private mDataReader As IDataReader

    Public Sub New(ByVal DataReader As IDataReader)
      mDataReader = DataReader
    End Sub

    Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
      If mDataReader.IsDBNull(i) Then Return Nothing
      Return mDataReader.GetValue(i)
    End Function

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements IDataRecord.Item
      Get
        Return GetValue(i)
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As Object Implements IDataRecord.Item
      Get
        Return GetValue(GetOrdinal(name))
      End Get
    End Property

    Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
      If mDataReader.IsDBNull(i) Then Return ""
      Return mDataReader.GetString(i)
    End Function

    Public Function GetString(ByVal name As String) As String
      Return GetString(GetOrdinal(name))
    End Function

    Public Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetInt32(i)
    End Function

    Public Function GetInt32(ByVal name As String) As Integer
      Return GetInt32(GetOrdinal(name))
    End Function

    Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetInt16(i)
    End Function

    Public Function GetInt16(ByVal name As String) As Short
      Return GetInt16(GetOrdinal(name))
    End Function

    Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetInt64(i)
    End Function

    Public Function GetInt64(ByVal name As String) As Long
      Return GetInt64(GetOrdinal(name))
    End Function

    Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetDecimal(i)
    End Function

    Public Function GetDecimal(ByVal name As String) As Decimal
      Return GetDecimal(GetOrdinal(name))
    End Function

    Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetDouble(i)
    End Function

    Public Function GetDouble(ByVal name As String) As Double
      Return GetDouble(GetOrdinal(name))
    End Function

    Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetFloat(i)
    End Function

    Public Function GetFloat(ByVal name As String) As Single
      Return GetFloat(GetOrdinal(name))
    End Function

    Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
      If mDataReader.IsDBNull(i) Then Return False
      Return mDataReader.GetBoolean(i)
    End Function

    Public Function GetBoolean(ByVal name As String) As Boolean
      Return GetBoolean(GetOrdinal(name))
    End Function

    Public Function GetGuid(ByVal i As Integer) As Guid Implements IDataRecord.GetGuid
      If mDataReader.IsDBNull(i) Then Return Guid.Empty
      Return mDataReader.GetGuid(i)
    End Function

    Public Function GetGuid(ByVal name As String) As Guid
      Return GetGuid(GetOrdinal(name))
    End Function

    Public Function GetSmartDate(ByVal i As Integer) As SmartDate
      Dim Result As New SmartDate
      If Not mDataReader.IsDBNull(i) Then Result.Date = mDataReader.GetDateTime(i)
      Return Result
    End Function

    Public Function GetSmartDate(ByVal name As String) As SmartDate
      Return GetSmartDate(GetOrdinal(name))
    End Function

    Public Function GetDateTime(ByVal i As Integer) As Date Implements IDataRecord.GetDateTime
      If mDataReader.IsDBNull(i) Then Return Date.MinValue
      Return mDataReader.GetDateTime(i)
    End Function

    Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetByte(i)
    End Function

    Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
      If mDataReader.IsDBNull(i) Then Return Char.MinValue
      Return mDataReader.GetChar(i)
    End Function

    Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
    End Function

    Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
      If mDataReader.IsDBNull(i) Then Return 0
      Return mDataReader.GetChars(i, fieldoffset, buffer, bufferoffset, length)
    End Function

    Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
      Return mDataReader.GetData(i)
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
      Return mDataReader.GetDataTypeName(i)
    End Function

    Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataRecord.GetFieldType
      Return mDataReader.GetFieldType(i)
    End Function

    Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
      Return mDataReader.GetName(i)
    End Function

    Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
      Return mDataReader.GetOrdinal(name)
    End Function

    Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
      Return mDataReader.GetValues(values)
    End Function

    Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
      Return mDataReader.IsDBNull(i)
    End Function

    Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
      Get
        Return mDataReader.FieldCount
      End Get
    End Property

    Public Function Read() As Boolean Implements IDataReader.Read
      Return mDataReader.Read()
    End Function

    Public Function NextResult() As Boolean Implements IDataReader.NextResult
      Return mDataReader.NextResult()
    End Function

    Public Sub Close() Implements IDataReader.Close
      mDataReader.Close()
    End Sub

    Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
      Return mDataReader.GetSchemaTable()
    End Function

    Public ReadOnly Property Depth() As Integer Implements IDataReader.Depth
      Get
        Return mDataReader.Depth
      End Get
    End Property

    Public ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
      Get
        Return mDataReader.IsClosed
      End Get
    End Property

    Public ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
      Get
        Return mDataReader.RecordsAffected
      End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
      mDataReader.Dispose()
    End Sub

  End Class

End Namespace
