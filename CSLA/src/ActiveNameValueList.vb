Imports System.Runtime.Serialization

''' <summary>
''' Name/value list whose pairs can be bound to a list control.
''' </summary>
<Serializable()> _
Public Class ActiveNameValueList
  Inherits NameValueList

  Protected Shared DataPortal As ActivePortal = ActivePortal.Instance

  Protected Sub New()
  End Sub

  Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New(info, context)
  End Sub

  ''' <summary>
  ''' The pairs in list order as DictionaryEntry items, for ValueMember "Key" and DisplayMember
  ''' "Value".
  ''' </summary>
  Public ReadOnly Property BindableList() As IList
    Get
      Dim Result As New ArrayList
      For i As Integer = 0 To Count - 1
        Result.Add(New DictionaryEntry(BaseGetKey(i), BaseGet(i)))
      Next
      Return Result
    End Get
  End Property

End Class

''' <summary>
''' A name/value list held in the cache.
''' </summary>
<Serializable()> _
Public Class ActiveLookup
  Inherits ActiveNameValueList
End Class
