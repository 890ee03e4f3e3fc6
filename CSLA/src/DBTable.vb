''' <summary>
''' Names the table behind a class; at most one per class, and subclasses inherit it.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)> _
Public Class DBTable
  Inherits Attribute

  Protected mTableName As String = ""
  Protected mTableOwner As String = ""

  ''' <summary>
  ''' An omitted owner stays empty.
  ''' </summary>
  Public Sub New(ByVal TableName As String, Optional ByVal TableOwner As String = "")
    mTableName = TableName
    mTableOwner = TableOwner
  End Sub

  Public Property TableName() As String
    Get
      Return mTableName
    End Get
    Set(ByVal Value As String)
      mTableName = Value
    End Set
  End Property

  Public Property TableOwner() As String
    Get
      Return mTableOwner
    End Get
    Set(ByVal Value As String)
      mTableOwner = Value
    End Set
  End Property

End Class

''' <summary>
''' Maps one property to a column name, a DbType and nullability; at most one per property.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)> _
Public Class DBColumn
  Inherits Attribute

  Protected mColumnName As String = ""
  ''' <summary>
  ''' Nothing gives the enum's zero value until the constructor sets the real type.
  ''' </summary>
  Protected mColumnType As System.Data.DbType = Nothing
  Protected mNullable As Boolean = False

  Public Sub New(ByVal ColumnName As String, ByVal ColumnType As System.Data.DbType, ByVal Nullable As Boolean)
    Me.mColumnName = ColumnName
    Me.mColumnType = ColumnType
    Me.mNullable = Nullable
  End Sub

  Public Property ColumnName() As String
    Get
      Return mColumnName
    End Get
    Set(ByVal Value As String)
      mColumnName = Value
    End Set
  End Property

  Public Property ColumnType() As System.Data.DbType
    Get
      Return mColumnType
    End Get
    Set(ByVal Value As System.Data.DbType)
      mColumnType = Value
    End Set
  End Property

  Public Property Nullable() As Boolean
    Get
      Return mNullable
    End Get
    Set(ByVal Value As Boolean)
      mNullable = Value
    End Set
  End Property

End Class

''' <summary>
''' MustInherit base for field-level markers. It only stores a name, and DBNullable, DBRequired and
''' DBPrimaryKey add nothing beyond their type.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)> _
Public MustInherit Class DBField
  Inherits Attribute

  Private mName As String = ""

  Public Sub New(ByVal Name As String)
    mName = Name
  End Sub

  Public ReadOnly Property Name() As String
    Get
      Return mName
    End Get
  End Property

End Class

''' <summary>
''' Each subclass repeats AttributeUsage, so the Field target and single-use rule apply to it
''' directly.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)> _
Public Class DBNullable
  Inherits DBField

  Public Sub New(ByVal Name As String)
    MyBase.New(Name)
  End Sub

End Class

<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)> _
Public Class DBRequired
  Inherits DBField

  Public Sub New(ByVal Name As String)
    MyBase.New(Name)
  End Sub
End Class

<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)> _
Public Class DBPrimaryKey
  Inherits DBField

  Public Sub New(ByVal Name As String)
    MyBase.New(Name)
  End Sub
End Class


''' <summary>
''' Property-level counterpart of DBPrimaryKey, carrying a column name and DbType but no
''' nullability.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)> _
Public Class DBPrimaryKeyField
  Inherits Attribute

  Protected mColumnName As String = ""
  Protected mColumnType As System.Data.DbType = Nothing

  Public Sub New(ByVal ColumnName As String, ByVal ColumnType As System.Data.DbType)
    Me.mColumnName = ColumnName
    Me.mColumnType = ColumnType
  End Sub

  Public Property ColumnName() As String
    Get
      Return mColumnName
    End Get
    Set(ByVal Value As String)
      mColumnName = Value
    End Set
  End Property

  Public Property ColumnType() As System.Data.DbType
    Get
      Return mColumnType
    End Get
    Set(ByVal Value As System.Data.DbType)
      mColumnType = Value
    End Set
  End Property

End Class
