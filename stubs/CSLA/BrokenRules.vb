' Stands in for the CSLA-style framework's validation rules (BrokenRules with Rule, RuleArgs,
' RuleHandler and RulesCollection), written from its callers in this repository, not recalled from
' any published framework.

''' <summary>
''' Rules of one object and the list of those now broken. Rules added with AddRule are kept under
''' a name and run against the target object by CheckRules; Assert sets a rule broken or not
''' directly. Only the broken list takes part in undo.
''' </summary>
<Serializable()> _
Public Class BrokenRules

  Public Delegate Function RuleHandler(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

  <Serializable()> _
  Public Class RuleArgs
    Private mPropertyName As String
    Private mDescription As String = ""

    Public Sub New(ByVal PropertyName As String)
      mPropertyName = PropertyName
    End Sub

    Public ReadOnly Property PropertyName() As String
      Get
        Return mPropertyName
      End Get
    End Property

    Public Property Description() As String
      Get
        Return mDescription
      End Get
      Set(ByVal Value As String)
        mDescription = Value
      End Set
    End Property
  End Class

  <Serializable()> _
  Public Class Rule
    Private mRule As String
    Private mDescription As String
    Private mProperty As String

    Friend Sub New(ByVal Rule As String, ByVal Description As String, ByVal [Property] As String)
      mRule = Rule
      mDescription = Description
      mProperty = [Property]
    End Sub

    Public ReadOnly Property Rule() As String
      Get
        Return mRule
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return mDescription
      End Get
    End Property

    Public ReadOnly Property [Property]() As String
      Get
        Return mProperty
      End Get
    End Property
  End Class

  <Serializable()> _
  Public Class RulesCollection
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Rule
      Get
        Return CType(List(Index), Rule)
      End Get
    End Property

    Friend Function IndexOf(ByVal Rule As String) As Integer
      For i As Integer = 0 To InnerList.Count - 1
        If Item(i).Rule = Rule Then Return i
      Next
      Return -1
    End Function

    Friend Sub Add(ByVal Rule As Rule)
      InnerList.Add(Rule)
    End Sub
  End Class

  Private mTarget As Object
  ''' <summary>
  ''' Rule name to an ArrayList of DictionaryEntry (handler, arguments).
  ''' </summary>
  Private mRules As New Hashtable
  Private mBroken As New RulesCollection

  Public ReadOnly Property Count() As Integer
    Get
      Return mBroken.Count
    End Get
  End Property

  Public Sub SetTargetObject(ByVal Target As Object)
    mTarget = Target
  End Sub

  Public Sub AddRule(ByVal Handler As RuleHandler, ByVal RuleName As String, ByVal Args As RuleArgs)
    If Not mRules.ContainsKey(RuleName) Then mRules.Add(RuleName, New ArrayList)
    CType(mRules(RuleName), ArrayList).Add(New DictionaryEntry(Handler, Args))
  End Sub

  ''' <summary>
  ''' Adds the rule to the broken list once while IsBroken, removes it otherwise.
  ''' </summary>
  Public Sub Assert(ByVal Rule As String, ByVal Description As String, ByVal [Property] As String, ByVal IsBroken As Boolean)
    Dim Index As Integer = mBroken.IndexOf(Rule)
    If IsBroken Then
      If Index < 0 Then mBroken.Add(New Rule(Rule, Description, [Property]))
    ElseIf Index >= 0 Then
      mBroken.RemoveAt(Index)
    End If
  End Sub

  Public Sub CheckRules()
    For Each RuleName As String In mRules.Keys
      CheckRules(RuleName)
    Next
  End Sub

  ''' <summary>
  ''' Runs the rules added under RuleName; the name is broken when a handler returns False.
  ''' </summary>
  Public Sub CheckRules(ByVal RuleName As String)
    If Not mRules.ContainsKey(RuleName) Then Exit Sub
    For Each Entry As DictionaryEntry In CType(mRules(RuleName), ArrayList)
      Dim Args As RuleArgs = CType(Entry.Value, RuleArgs)
      Dim Broken As Boolean = Not CType(Entry.Key, RuleHandler).Invoke(mTarget, Args)
      Assert(RuleName, Args.Description, Args.PropertyName, Broken)
      If Broken Then Exit For
    Next
  End Sub

  Friend Function GetBrokenRules() As RulesCollection
    Return mBroken
  End Function

  Friend Sub SetBrokenRules(ByVal Broken As RulesCollection)
    mBroken = Broken
  End Sub

End Class
