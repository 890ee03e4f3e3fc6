' Stands in for the CSLA-style framework's SmartDate, written from its callers in this repository,
' not recalled from any published framework.

''' <summary>
''' A date that may be empty: empty by default, set by assigning Date. An empty date reads as
''' Date.MinValue, is stored as DBNull and shows as "".
''' </summary>
<Serializable()> _
Public Structure SmartDate

  Private mDate As Date
  Private mHasDate As Boolean

  Public Property [Date]() As Date
    Get
      Return mDate
    End Get
    Set(ByVal Value As Date)
      mDate = Value
      mHasDate = True
    End Set
  End Property

  Public ReadOnly Property IsEmpty() As Boolean
    Get
      Return Not mHasDate
    End Get
  End Property

  Public ReadOnly Property DBValue() As Object
    Get
      If IsEmpty Then Return DBNull.Value
      Return mDate
    End Get
  End Property

  Public ReadOnly Property Text() As String
    Get
      If IsEmpty Then Return ""
      Return mDate.ToShortDateString()
    End Get
  End Property

End Structure
