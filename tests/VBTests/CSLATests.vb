' Tests the Active business base classes through small subclasses and checks their visible
' results. TestRoot owns a TestChildren list of TestChild objects and folds the list's dirty flag
' into its own, so a change to a child shows on the root. TestListener and TestChildren count
' channel notifications, and Watcher records each observer event as Name=Value text. The shared
' fetch functions keep static counters, so the cache test can tell a new fetch from a cached
' value, and DBCustomer and DBNote carry the attributes that the SQL generator reads.
Imports CSLA
Imports Xunit

''' <summary>
''' The business-object layer of CSLA, driven through small subclasses of its Active bases:
''' undo, rules and save, dirty tracking through observers, deleted children, the cache, the log,
''' the broken-rules text and the SQL text generator.
''' </summary>
Public Class CSLATests

  ''' <summary>
  ''' A root with a required name, a NotUndoable note and an observed child list.
  ''' </summary>
  <Serializable()> _
  Public Class TestRoot
    Inherits ActiveBusinessBase

    ''' <summary>
    ''' Starts empty, so the Required rule is broken on a new root.
    ''' </summary>
    Private mName As String = ""
    ''' <summary>
    ''' NotUndoable keeps this field out of the undo snapshot, so CancelEdit leaves it as edited.
    ''' </summary>
    <NotUndoable()> Public Note As String = ""
    ''' <summary>
    ''' Marked AutoObserve; the child-change test expects a rename inside this list to reach the
    ''' root's observers as IsDirty=True.
    ''' </summary>
    <AutoObserve()> Public Children As New TestChildren
    Public Updated As Boolean = False

    Public Sub New()
      BrokenRules.SetTargetObject(Me)
      BrokenRules.AddRule(AddressOf ActiveRules.Required, "Name", New RequiredRuleArgs("Name", "Name is required"))
      BrokenRules.CheckRules()
      ' Field initialisers have already run at this point, so Children exists when the object
      ' registers.
      RegisterToObjects()
    End Sub

    Public Property Name() As String
      Get
        Return mName
      End Get
      Set(ByVal Value As String)
        mName = Value
        PropertyChange("Name", Value)
      End Set
    End Property

    Public Overrides ReadOnly Property IsDirty() As Boolean
      Get
        ' The base flag covers only this object's own fields; OrElse adds the child list, so the
        ' root counts as changed after a child edit even when Name is untouched.
        Return MyBase.IsDirty OrElse Children.IsDirty
      End Get
    End Property

    Protected Overrides Sub DataPortal_Update()
      Updated = True
      ' Records that the portal called the update and marks the root saved, so after Save it is
      ' neither new nor dirty.
      MarkOld()
    End Sub
  End Class

  ''' <summary>
  ''' An object that counts what it hears on the channels it listens on.
  ''' </summary>
  <Serializable()> _
  Public Class TestListener
    Inherits ActiveBusinessBase

    Public Heard As Integer = 0

    Public Sub Listen(ByVal Channel As String)
      RegisterToChannel(Channel)
    End Sub

    Protected Overrides Sub ChannelNotification(ByVal Evt As Observer.ChannelEvent)
      ' Runs once for each message on a channel this object registered to, and only counts it.
      Heard += 1
    End Sub
  End Class

  ''' <summary>
  ''' A saved child whose name is required.
  ''' </summary>
  <Serializable()> _
  Public Class TestChild
    Inherits ActiveBusinessBase

    Private mName As String

    Public Sub New(ByVal Name As String)
      mName = Name
      BrokenRules.SetTargetObject(Me)
      BrokenRules.AddRule(AddressOf ActiveRules.Required, "Name", New RequiredRuleArgs("Name", "Child name is required"))
      BrokenRules.CheckRules()
      ' Marked as a child and as old, so a new child starts out saved, and only a later edit or
      ' removal makes it dirty.
      MarkAsChild()
      MarkOld()
    End Sub

    Public Property Name() As String
      Get
        Return mName
      End Get
      Set(ByVal Value As String)
        mName = Value
        PropertyChange("Name", Value)
      End Set
    End Property
  End Class

  <Serializable()> _
  Public Class TestChildren
    Inherits ActiveBusinessCollectionBase

    Public Sub New()
      MarkAsChild()
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As TestChild
      Get
        Return CType(List(Index), TestChild)
      End Get
    End Property

    Public Sub Add(ByVal Child As TestChild)
      List.Add(Child)
    End Sub

    Public Sub Remove(ByVal Child As TestChild)
      ' Removing through the base list marks the child deleted and moves it to deletedList, as the
      ' removal test checks.
      List.Remove(Child)
    End Sub

    Public ReadOnly Property Deleted() As ArrayList
      Get
        ' Exposes the base class's deletedList, so tests can see the removed children.
        Return deletedList
      End Get
    End Property

    Public Heard As Integer = 0

    Public Sub Listen(ByVal Channel As String)
      RegisterToChannel(Channel)
    End Sub

    Protected Overrides Sub ChannelNotification(ByVal Evt As Observer.ChannelEvent)
      Heard += 1
    End Sub
  End Class

  Private Class Watcher
    Implements Observer.IObserver

    Public Events As New ArrayList

    Public Sub Notification(ByVal Evt As Observer.EventBase) Implements Observer.IObserver.Notification
      Dim E As Observer.ObserverEvent = CType(Evt, Observer.ObserverEvent)
      ' Every event is taken to be an ObserverEvent and stored as text such as IsDirty=True or
      ' Prices=2.
      Events.Add(E.Name & "=" & CStr(E.Value))
    End Sub
  End Class

  <DBTable("Customers", "dbo")> _
  Public Class DBCustomer
    ''' <summary>
    ''' The key is non-zero and the name holds an apostrophe, so the generated SQL shows both bare
    ''' numbers and doubled quotes.
    ''' </summary>
    <DBPrimaryKey("ID")> Public ID As Integer = 7
    <DBRequired("Name")> Public Name As String = "O'Neil"
  End Class

  <DBTable("Notes")> _
  Public Class DBNote
    ''' <summary>
    ''' Text is left Nothing and the class has no primary key, so an update or delete without a
    ''' where clause has nothing to filter on.
    ''' </summary>
    <DBNullable("Text")> Public Text As String
    <DBNullable("Mark")> Public Mark As Char = "a"c
  End Class

  Private Shared mFetches As Integer = 0

  ''' <summary>
  ''' Cached for two seconds; each real call raises the counter, so the returned number counts the
  ''' fetches.
  ''' </summary>
  <CacheFetcher(ExpirationSeconds:=2)> _
  Public Shared Function FetchCount() As Object
    mFetches += 1
    Return mFetches
  End Function

  Private Shared mPrices As Integer = 0

  ''' <summary>
  ''' The cache test expects a publish on PricesChanged to refetch this value and report it to
  ''' observers under the name Prices.
  ''' </summary>
  <CacheFetcher("PricesChanged", "Prices")> _
  Public Shared Function FetchPrices() As Object
    mPrices += 1
    Return mPrices
  End Function

  ''' <summary>
  ''' Lets the cache test check that a fetch returning Nothing gives Nothing back.
  ''' </summary>
  Public Shared Function FetchNothing() As Object
    Return Nothing
  End Function

  <Fact()> _
  Public Sub CancelEditRestoresUndoableStateAndApplyEditKeepsIt()
    Dim Root As New TestRoot
    Root.Children.Add(New TestChild("a"))
    Root.BeginEdit()
    Root.Name = "Edited"
    Root.Note = "kept"
    Root.Children(0).Name = "b"
    Root.Children.Add(New TestChild("c"))
    ' Cancel returns Name and the child list to the snapshot from BeginEdit, dropping the added
    ' child c and undoing the rename from a to b; the broken Name rule is back as well.
    Root.CancelEdit()
    Assert.Equal("", Root.Name)
    Assert.False(Root.IsValid)
    Assert.Equal("kept", Root.Note)
    Assert.Equal(1, Root.Children.Count)
    Assert.Equal("a", Root.Children(0).Name)

    Root.BeginEdit()
    Root.Name = "Applied"
    Root.ApplyEdit()
    ' ApplyEdit ends the edit level, so this later CancelEdit has no snapshot to return to and the
    ' applied name stays.
    Root.CancelEdit()
    Assert.Equal("Applied", Root.Name)
  End Sub

  <Fact()> _
  Public Sub SaveRefusesBrokenRulesAndUpdatesThroughThePortal()
    Dim Root As New TestRoot
    Assert.False(Root.IsValid)
    ' Save checks validity first and throws with the resource text NoSaveInvalidException.
    Dim ex As ValidationException = Assert.Throws(Of ValidationException)(Function() Root.Save())
    Assert.False(String.IsNullOrEmpty(ex.Message))
    Assert.Equal(CSLA.Resources.Strings.GetResourceString("NoSaveInvalidException"), ex.Message)

    Root.Name = "Valid"
    ' Setting Name makes the root dirty and valid, so it can be saved.
    Assert.True(Root.IsSavable)
    ' Save hands back the same instance here, and DataPortal_Update has run on it.
    Assert.Same(Root, Root.Save())
    Assert.True(Root.Updated)
    Assert.False(Root.IsNew)
    Assert.False(Root.IsDirty)
  End Sub

  <Fact()> _
  Public Sub ChildChangeDirtiesCollectionAndParentAndReachesObserver()
    Dim Root As New TestRoot
    Root.Children.Add(New TestChild("a"))
    Root.Name = "Saved"
    ' Saving first clears the dirty flags, so the watcher sees only the change that follows.
    Root.Save()
    Dim W As New Watcher
    Root.Register(W)
    Assert.False(Root.IsDirty)

    Root.Children(0).Name = "b"
    Assert.True(Root.Children.IsDirty)
    Assert.True(Root.IsDirty)
    Assert.True(W.Events.Contains("IsDirty=True"))
  End Sub

  <Fact()> _
  Public Sub RemovedChildIsMarkedDeleted()
    Dim Children As New TestChildren
    Dim Child As New TestChild("a")
    Children.Add(Child)
    Children.Remove(Child)
    ' Remove marks the child deleted and dirty and moves it to the deleted list, which makes the
    ' collection dirty as well.
    Assert.True(Child.IsDeleted)
    Assert.True(Child.IsDirty)
    Assert.Equal(0, Children.Count)
    Assert.True(Children.Deleted.Contains(Child))
    Assert.True(Children.IsDirty)
  End Sub

  <Fact()> _
  Public Sub ApplySortOrdersChildrenByAPropertyWithoutDeletingThem()
    Dim Children As New TestChildren
    Children.Add(New TestChild("b"))
    Children.Add(New TestChild("c"))
    Children.Add(New TestChild("a"))
    Dim Bindable As ComponentModel.IBindingList = Children
    Dim Prop As ComponentModel.PropertyDescriptor = ComponentModel.TypeDescriptor.GetProperties(GetType(TestChild)).Find("Name", False)
    ' Sorting through IBindingList reorders the children to c, b, a in place; the deleted list
    ' stays empty, so the reorder does not go through Remove.
    Bindable.ApplySort(Prop, ComponentModel.ListSortDirection.Descending)
    Assert.Same(Prop, Bindable.SortProperty)
    Assert.Equal("c", Children(0).Name)
    Assert.Equal("a", Children(2).Name)
    Assert.Equal(0, Children.Deleted.Count)
  End Sub

  <Fact()> _
  Public Sub CacheFetchesOnceAndAgainAfterExpiry()
    Dim Fetcher As New CacheObjectFetcher(AddressOf FetchCount)
    Assert.Equal(1, ActiveCache.Instance(Fetcher))
    Assert.Equal(1, ActiveCache.Instance(Fetcher))
    ' 3.1 seconds is past the two-second expiry, so the next call fetches again and returns 2.
    Threading.Thread.Sleep(3100)
    Assert.Equal(2, ActiveCache.Instance(Fetcher))

    ' A fetcher that returns Nothing gets Nothing back.
    Assert.Null(ActiveCache.Instance(New CacheObjectFetcher(AddressOf FetchNothing)))
    Dim W As New Watcher
    ActiveCache.Instance.Register(W)
    Try
      ' This is the first fetch of prices, so the counter reads 1.
      Assert.Equal(1, ActiveCache.Instance(New CacheObjectFetcher(AddressOf FetchPrices)))
      ' Publishing on the channel named in FetchPrices' attribute makes the cache fetch again, and
      ' the watcher registered on the cache receives Prices=2.
      Observer.EventChannels.Publish(New TestRoot, "PricesChanged", "", Nothing)
      Assert.True(W.Events.Contains("Prices=2"))
    Finally
      ActiveCache.Instance.Unregister(W)
    End Try
  End Sub

  <Fact()> _
  Public Sub ACopyListensOnItsChannelsAgain()
    Dim One As New TestListener
    Dim List As New TestChildren
    One.Listen("Copies")
    List.Listen("Copies")
    ' Clone gives separate copies; each copy registers on Copies itself, and each must hear the
    ' single publish below exactly once.
    Dim OneCopy As TestListener = CType(One.Clone(), TestListener)
    Dim ListCopy As TestChildren = CType(List.Clone(), TestChildren)
    OneCopy.Listen("Copies")
    ListCopy.Listen("Copies")
    Observer.EventChannels.Publish(One, "Copies", "", Nothing)
    Assert.Equal(1, OneCopy.Heard)
    Assert.Equal(1, ListCopy.Heard)
  End Sub

  <Fact()> _
  Public Sub LogKeepsItsWindowOfEntries()
    Dim Current As ActiveLog = ActiveLog.Current
    Current.Enabled = True
    ' The log is shared, so it is switched on only for this test and off again in Finally; with
    ' MaxEntries at 2, the oldest entry is dropped when a third arrives.
    Current.MaxEntries = 2
    Try
      Current.Log("one")
      Current.Log("two")
      Current.Log("three")
      Assert.Equal(2, Current.Count)
      ' Entries stay in arrival order: one is gone, two comes first and three second.
      Assert.Equal("two", Current(0).Text)
      Assert.Equal("three", Current(1).Text)
    Finally
      Current.Enabled = False
    End Try
  End Sub

  <Fact()> _
  Public Sub BrokenRulesTextListsObjectAndChildren()
    Dim Root As New TestRoot
    ' The child has an empty name, so both the root and the child break their Required rule.
    Root.Children.Add(New TestChild(""))
    Dim Text As String = ActiveBrokenRules.GetRulesAsString(Root)
    Assert.Contains("Name is required", Text)
    Assert.Contains("Child name is required", Text)
  End Sub

  <Fact()> _
  Public Sub SqlGeneratorBuildsStatementsFromAttributes()
    Dim C As New DBCustomer
    ' Text values are quoted with apostrophes doubled, numbers are left bare, and each value is
    ' followed by a space; the schema prefix comes from the table attribute.
    Assert.Equal("insert into dbo.Customers (ID, Name) values (7 , 'O''Neil' );", SqlGenerator.GetInsertSQL(C))
    Assert.Equal("select ID, Name from dbo.Customers;", SqlGenerator.GetSelectSQL(C))
    Assert.Equal("update dbo.Customers set ID = 7 , Name = 'O''Neil'  where (ID = 7 );", SqlGenerator.GetUpdateSQL(C))
    Assert.Equal("delete from dbo.Customers where (ID = 7 );", SqlGenerator.GetDeleteSQL(C))
    ' Integer maps to int and String to nvarchar(255), both not null here, and the key column goes
    ' into the primary key clause.
    Assert.Equal("create table dbo.Customers (ID int not null, Name nvarchar(255) not null, primary key (ID));", SqlGenerator.GetCreateTableSQL(C))

    Dim N As New DBNote
    ' Text of Nothing becomes an empty quoted string, and the Char field is quoted like text.
    Assert.Equal("insert into Notes (Text, Mark) values ('' , 'a' );", SqlGenerator.GetInsertSQL(N))
    ' With an explicit condition, delete works even without a primary key.
    Assert.Equal("delete from Notes where (Text = 'x');", SqlGenerator.GetDeleteSQL(N, "Text = 'x'"))
    ' With no key and no condition, update and delete cannot form a where clause and throw.
    Assert.Throws(Of Exception)(Function() SqlGenerator.GetUpdateSQL(N))
    Assert.Throws(Of Exception)(Function() SqlGenerator.GetDeleteSQL(N))
  End Sub

End Class
