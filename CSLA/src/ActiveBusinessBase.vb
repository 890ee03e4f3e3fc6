Imports System.Collections
Imports CSLA.Validation
Imports CSLA.Security
Imports CSLA.Data
Imports Observer
Imports CSLA.Utility
Imports CSLA.Core
Imports System.Runtime.Serialization
Imports CSLA.Server

''' <summary>
''' Business objects of this type both observe and are observed: they watch their own children and
''' the shared cache, and re-raise IsDirty, IsValid and matching cache events to their own
''' observers through a re-entrancy-safe queue. Channel publications and registrations made on the
''' server are held in serialized lists and replayed on the remoting client when the object is
''' deserialized during a portal call.
''' </summary>
<Serializable()> _
Public Class ActiveBusinessBase
  Inherits BusinessBase
  Implements IEditableBusinessObject

#Region " Cache Management "

  ' track what objects we are using in the cache
  <NotUndoable()> _
  Protected Shared mCacheUsages As New Collections.Hashtable

  ''' <summary>
  ''' The shared mCacheUsages table above is a single table for every class derived from this one,
  ''' keyed by fetcher, and Notification scans it to decide which cache events to forward.
  ''' </summary>
  Protected Shared DataPortal As ActivePortal = ActivePortal.Instance

  ''' <summary>
  ''' Runs from the constructor and again on the server when the data portal is invoked; overrides
  ''' are expected to call FetchCacheObject for each cached item the object needs.
  ''' </summary>
  Protected Friend Overridable Sub FetchCacheObjects()
  End Sub

  ''' <summary>
  ''' Queues the fetcher on the current transfer buffer so the cached data can travel with the
  ''' server call; when no transfer buffer exists this does nothing.
  ''' </summary>
  Protected Shared Sub FetchCacheObject(ByVal Fetcher As CacheObjectFetcher)
    If ActiveTransferBuffer.GetTransferBuffer IsNot Nothing Then
      ActiveTransferBuffer.Current.Fetch(Fetcher)
    End If
  End Sub

  ''' <summary>
  ''' Records the fetcher's usage only the first time it is seen, so a later call with a different
  ''' NotifyEvent keeps the first event name; the object itself always comes from
  ''' ActiveCache.Instance.
  ''' </summary>
  Protected Shared Function GetCacheObject(ByVal Fetcher As CacheObjectFetcher, Optional ByVal NotifyEvent As String = "") As Object
    SyncLock mCacheUsages
      If Not mCacheUsages.ContainsKey(Fetcher) Then
        mCacheUsages.Add(Fetcher, New CacheUsage(Fetcher, NotifyEvent))
      End If
    End SyncLock
    Return ActiveCache.Instance(Fetcher)
  End Function

  ''' <summary>
  ''' The CType throws InvalidCastException if the cached object for this fetcher is not an
  ''' ActiveLookup.
  ''' </summary>
  Protected Shared Function GetCacheLookup(ByVal Fetcher As CacheObjectFetcher, Optional ByVal NotifyEvent As String = "") As ActiveLookup
    Return CType(GetCacheObject(Fetcher, NotifyEvent), ActiveLookup)
  End Function

#End Region

#Region " IBusinessObject "

  Private Function IBusinessObject_Clone() As Object Implements IBusinessObject.Clone
    Return Clone()
  End Function

  Protected Overridable Function Business_Equals(ByVal BusObject As Object) As Boolean Implements IBusinessObject.Equals
    Return Me.Equals(BusObject)
  End Function

  Protected Function Business_GetType() As System.Type Implements IBusinessObject.GetType
    Return Me.GetType()
  End Function

  Protected Overridable Function Business_ToString() As String Implements IBusinessObject.ToString
    Return Me.ToString()
  End Function

#End Region

#Region " IEditableBusinessObject "

  Private Sub IEditableBusinessObject_BeginEdit() Implements IEditableBusinessObject.BeginEdit
    BeginEdit()
  End Sub

  Private Sub IEditableBusinessObject_ApplyEdit() Implements IEditableBusinessObject.ApplyEdit
    ApplyEdit()
  End Sub

  Private Sub IEditableBusinessObject_CancelEdit() Implements IEditableBusinessObject.CancelEdit
    CancelEdit()
  End Sub

  Private ReadOnly Property IEditableBusinessObject_IsDirty() As Boolean Implements IEditableBusinessObject.IsDirty
    Get
      Return IsDirty
    End Get
  End Property

  Private ReadOnly Property IEditableBusinessObject_IsValid() As Boolean Implements IEditableBusinessObject.IsValid
    Get
      Return IsValid
    End Get
  End Property

  Public Function GetAllBrokenRulesString() As String Implements IEditableBusinessObject.GetAllBrokenRulesString
    Return ActiveBrokenRules.GetRulesAsString(Me)
  End Function

  Public Function GetAllBrokenRulesList() As ArrayList Implements IEditableBusinessObject.GetAllBrokenRulesList
    Return ActiveBrokenRules.GetRulesAsList(Me)
  End Function

  Private ReadOnly Property IEditableBusinessObject_IsChild() As Boolean Implements IEditableBusinessObject.IsChild
    Get
      Return IsChild
    End Get
  End Property

#End Region

#Region " Tracking Properties "

  ''' <summary>
  ''' This method lets a business object notify the UI that
  ''' a property has changed.
  ''' </summary>
  ''' <param name="PropertyName">Name of the property.</param>
  ''' <param name="Value">A value indicating the property's current value.</param>
  ''' <remarks>
  ''' Call this method any time the value of a property
  ''' changes from within your business object logic.
  ''' </remarks>
  Protected Sub PropertyChange(ByVal PropertyName As String, ByVal Value As Object)

    ' Rules are checked before marking dirty, so observers get the IsValid event first, then the
    ' property event, then IsDirty reflecting the mark just made.
    CheckRulesForProperty(PropertyName)
    MarkDirty()

    NotifyEvent(PropertyName, Value)
    NotifyEvent(BusinessEvents.IsDirty, IsDirty)

  End Sub

#End Region

#Region " Rule Checks "

  ''' <summary>
  ''' Called by the PropertyChange method to check rules
  ''' associated with a specific property.
  ''' </summary>
  ''' <param name="PropertyName">Name of the property.</param>
  Protected Sub CheckRulesForProperty(ByVal PropertyName As String)

    ' Passing the property name rechecks only rules registered under that name; an empty name
    ' would recheck every rule.
    CheckRulesNotify(PropertyName)

    ' now check custom and special rules
    OnCheckSpecialRules(PropertyName)

  End Sub

  ''' <summary>
  ''' Override this method in a subclass if you need to 
  ''' implement custom rule checking during PropertyChange.
  ''' </summary>
  Protected Overridable Sub OnCheckSpecialRules(ByVal PropertyName As String)
  End Sub

  ''' <summary>
  ''' Call this method to force the Validation logic to
  ''' recheck the Validation rules for a specific rule
  ''' and update the broken rules collection for that rule.
  ''' </summary>
  ''' <param name="RuleName">
  ''' Optional name of the rule to be rechecked. If this is omitted,
  ''' all rules are rechecked.
  ''' </param>
  ''' <remarks>
  ''' Call this method any time your business object changes
  ''' in a way that would affect its Validation rules.
  ''' </remarks>
  Protected Overridable Overloads Sub CheckRulesNotify(Optional ByVal RuleName As String = "")

    ' An empty name rechecks all rules; any other value rechecks just that rule set.
    If RuleName = "" Then
      BrokenRules.CheckRules()
    Else
      BrokenRules.CheckRules(RuleName)
    End If

    ' now check custom and special rules
    OnCheckRules(RuleName)

    ' IsValid is announced after every check, even when validity did not change.
    NotifyEvent(BusinessEvents.IsValid, IsValid)

  End Sub

  ''' <summary>
  ''' Implements custom create validity checking.
  ''' </summary>
  Protected Overridable Sub OnCheckRules(Optional ByVal RuleGroupName As String = "")
  End Sub

#End Region

#Region " Constructor "

  ''' <summary>
  ''' FetchCacheObjects runs on every construction, client or server.
  ''' </summary>
  Protected Sub New()
    FetchCacheObjects()
  End Sub

#End Region

#Region " Property Notification "

  ''' <summary>
  ''' The observer list and the queues are not serialized, so after deserialization they are
  ''' Nothing until first use, which is why every user tests them for Nothing and
  ''' RegisterToObjects rebuilds the links on the client.
  ''' </summary>
  <NonSerialized(), NotUndoable()> _
  Private mObservers As New ArrayList

  <NonSerialized(), NotUndoable()> _
  Private mRegisterQueue As New ArrayList
  <NonSerialized(), NotUndoable()> _
  Private mUnregisterQueue As New ArrayList
  <NonSerialized(), NotUndoable()> _
  Private mNotifyQueue As New Queue
  ''' <summary>
  ''' True while NotifyObserversNow is walking mObservers; Register, Unregister and
  ''' NotifyObservers defer their work while it is set.
  ''' </summary>
  <NotUndoable()> _
  Private mNotifying As Boolean = False

  ''' <summary>
  ''' During a notification pass the observer is queued rather than added, because adding to
  ''' mObservers would break the For Each in progress; duplicates are ignored in both paths.
  ''' </summary>
  Public Sub Register(ByVal Observer As Observer.IObserver) Implements Observer.IObservable.Register
    If mNotifying Then
      If mRegisterQueue Is Nothing Then
        mRegisterQueue = New ArrayList
      End If
      If Not mRegisterQueue.Contains(Observer) Then
        mRegisterQueue.Add(Observer)
      End If
    Else
      If mObservers Is Nothing Then
        mObservers = New ArrayList
      End If
      If Not mObservers.Contains(Observer) Then
        mObservers.Add(Observer)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Mirrors Register: removal is deferred during a notification pass and ignored if the observer
  ''' is not present.
  ''' </summary>
  Public Sub Unregister(ByVal Observer As Observer.IObserver) Implements Observer.IObservable.Unregister
    If mNotifying Then
      If mUnregisterQueue Is Nothing Then
        mUnregisterQueue = New ArrayList
      End If
      If Not mUnregisterQueue.Contains(Observer) Then
        mUnregisterQueue.Add(Observer)
      End If
    Else
      If mObservers Is Nothing Then
        mObservers = New ArrayList
      End If
      If mObservers.Contains(Observer) Then
        mObservers.Remove(Observer)
      End If
    End If
  End Sub

  ''' <summary>
  ''' OnNotification sees every incoming event before any filtering, including events this class
  ''' then ignores.
  ''' </summary>
  Private Sub Notification(ByVal Evt As Observer.EventBase) Implements Observer.IObserver.Notification

    OnNotification(Evt)

    ' Child IsDirty or IsValid events are re-raised with this object's own aggregated value, not
    ' the child's; other child event names are dropped.
    If ObserverHelper.AutoObserveChild(Me, Evt.Source) Then

      ' event from owned object
      If TypeOf Evt Is Observer.ObserverEvent Then

        Dim rEvt As Observer.ObserverEvent = CType(Evt, Observer.ObserverEvent)
        Select Case rEvt.Name

          Case BusinessEvents.IsDirty
            NotifyEvent(rEvt.Name, IsDirty)

          Case BusinessEvents.IsValid
            NotifyEvent(rEvt.Name, IsValid)

        End Select

      End If

    ElseIf Evt.Source Is ActiveCache.Instance AndAlso _
               TypeOf Evt Is Observer.ObserverEvent Then

      Dim rEvt As Observer.ObserverEvent = CType(Evt, Observer.ObserverEvent)
      Dim rsu As CacheUsage
      ' The same cache event is forwarded once for each usage whose NotifyEvent equals its name,
      ' and a usage registered with the default empty name only matches an event named by the
      ' empty string; the event is passed on unchanged, with the cache as its source.
      For Each rsu In mCacheUsages.Values
        ' see if we are interested in this event
        If rsu.NotifyEvent.Equals(rEvt.Name) Then
          NotifyObservers(rEvt)
        End If
      Next

    End If

  End Sub

  Protected Overridable Sub OnNotification(ByVal Evt As Observer.EventBase)
  End Sub

  ''' <summary>
  ''' Guards against re-entry; nested calls are prevented by NotifyObservers, which queues instead
  ''' of calling this while mNotifying is set.
  ''' </summary>
  Private Sub NotifyObserversNow(ByVal Evt As Observer.EventBase)

    If mNotifying Then Exit Sub
    mNotifying = True

    If mRegisterQueue Is Nothing Then
      mRegisterQueue = New ArrayList
    End If
    If mUnregisterQueue Is Nothing Then
      mUnregisterQueue = New ArrayList
    End If
    ' Starts each pass with empty queues so only changes requested during this pass are applied.
    mRegisterQueue.Clear()
    mUnregisterQueue.Clear()

    Try
      If mObservers Is Nothing Then
        mObservers = New ArrayList
      End If
      Dim o As Observer.IObserver
      For Each o In mObservers
        o.Notification(Evt)
      Next

      ' apply Register queue
      Dim ro2Add As Observer.IObserver
      ' Additions are applied before removals, so an observer that registers and then
      ' unregisters during the same pass ends up removed.
      For Each ro2Add In mRegisterQueue
        If Not mObservers.Contains(ro2Add) Then
          mObservers.Add(ro2Add)
        End If
      Next

      ' apply Unregister queue
      Dim ro2Remove As Observer.IObserver
      For Each ro2Remove In mUnregisterQueue
        If mObservers.Contains(ro2Remove) Then
          mObservers.Remove(ro2Remove)
        End If
      Next

    Finally

      ' empty Register/Unregister queues
      mRegisterQueue.Clear()
      mUnregisterQueue.Clear()
      ' The Finally resets the flag even if an observer throws, so later notifications still
      ' run; queued changes from a failed pass are discarded.
      mNotifying = False

    End Try

  End Sub

  ''' <summary>
  ''' Adds the Observer event to the queue of events to be 
  ''' raised to our obsevers.
  ''' </summary>
  ''' <param name="Evt">Observer event to be raised.</param>
  ''' <remarks></remarks>
  Protected Sub NotifyObservers(ByVal Evt As Observer.EventBase)

    ' mNotifyQueue is not serialized, so it must be recreated after deserialization.
    If mNotifyQueue Is Nothing Then
      mNotifyQueue = New Queue
    End If
    mNotifyQueue.Enqueue(Evt)

    ' If an observer raises another event while being notified, that event is only enqueued
    ' here; the outermost call keeps draining the queue, so events are delivered in order, one
    ' pass at a time, never nested.
    If Not mNotifying Then
      Do While mNotifyQueue.Count > 0
        NotifyObserversNow(CType(mNotifyQueue.Dequeue, Observer.EventBase))
      Loop
    End If

  End Sub

  ''' <summary>
  ''' Wraps a name and value with this object as source, so receivers can tell events from owned
  ''' children apart.
  ''' </summary>
  Protected Sub NotifyEvent(ByVal Name As String, ByVal Value As Object)

    NotifyObservers(New Observer.ObserverEvent(Me, Name, Value))

  End Sub

#End Region

#Region " Channel-Based Events "

  ''' <summary>
  ''' The last two lists are serialized with the object: server-side publications and channel
  ''' requests ride back to the client in mChannelEvents and mChannelRequests and are replayed in
  ''' Deserialized. mChannelRegistrations is not, since a new copy is registered on no channel.
  ''' </summary>
  <NonSerialized(), NotUndoable()> _
  Private mChannelRegistrations As New ArrayList
  <NotUndoable()> _
  Private mChannelEvents As New ArrayList
  <NotUndoable()> _
  Private mChannelRequests As New ArrayList

  Protected Sub PublishToChannel(ByVal Channel As String, ByVal Name As String, ByVal Value As Object)

    Dim rData As New Observer.ChannelEvent(Me, Channel, Name, Value)
    ' On the server the event is stored for replay after the object returns, instead of being
    ' published where no client subscriber can see it.
    If CodeRunning.OnServer Then
      mChannelEvents.Add(rData)
    Else
      Observer.EventChannels.Publish(rData)
    End If

  End Sub

  Protected Sub RegisterToChannel(ByVal Channel As String)

    ' On the server the request is stored once per channel and applied in Deserialized on the
    ' client.
    If CodeRunning.OnServer Then
      If Not mChannelRequests.Contains(Channel) Then
        mChannelRequests.Add(Channel)
      End If
    Else
      RegisterOnClient(Channel)
    End If

  End Sub

  Private Sub RegisterOnClient(ByVal Channel As String)

    If mChannelRegistrations Is Nothing Then
      mChannelRegistrations = New ArrayList
    End If
    ' The Contains check keeps a channel from being registered twice with EventChannels.
    If Not mChannelRegistrations.Contains(Channel) Then
      Observer.EventChannels.Register(Channel, Me)
      mChannelRegistrations.Add(Channel)
    End If

  End Sub

  ''' <summary>
  ''' Unregisters from every channel recorded in mChannelRegistrations and then empties the list,
  ''' so a second call does nothing.
  ''' </summary>
  Protected Sub UnregisterFromChannels()

    If mChannelRegistrations Is Nothing Then
      mChannelRegistrations = New ArrayList
    End If
    Dim s As String
    For Each s In mChannelRegistrations
      Observer.EventChannels.Unregister(s, Me)
    Next
    mChannelRegistrations.Clear()

  End Sub

  Protected Overridable Sub ChannelNotification(ByVal Evt As Observer.ChannelEvent)
  End Sub

  Private Sub ISubscriber_ChannelNotification(ByVal Evt As Observer.ChannelEvent) Implements Observer.ISubscriber.ChannelNotification
    Me.ChannelNotification(Evt)
  End Sub

#End Region

#Region " IDisposable "

  ''' <summary>
  ''' Follows the standard dispose pattern: managed children are disposed only when called with
  ''' True, and finalization is suppressed afterwards.
  ''' </summary>
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Private disposed As Boolean = False ' have we been disposed?

  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

    ' The disposed flag makes repeated calls do nothing; it is set even when disposing is False.
    If Not Me.disposed Then
      If disposing Then
        ' dispose owned child objects
        DisposeHelper.AutoDisposeChildren(Me)
      End If

      ' allows dispose code to remove self from observer list
      If Not mObservers Is Nothing Then
        mObservers.Clear()
      End If

      ' unregister self from any business objects
      UnregisterFromObjects()

      ' unregister self from any event channels
      UnregisterFromChannels()

    End If
    Me.disposed = True

  End Sub

#End Region

#Region " Object Serialization "

  Protected Friend Overloads Sub DumpSerializedState(ByVal Header As String, Optional ByVal Binary As Boolean = False)
    SerializedState.Dump(Me, Header, Binary)
  End Sub

  ''' <summary>
  ''' Sealed so the order below is fixed; derived classes hook in through OnAfterRemotingCall and
  ''' OnDeserialized.
  ''' </summary>
  Protected NotOverridable Overrides Sub Deserialized()

    MyBase.Deserialized()

    ' if we are a client-side object, we need to re-register
    ' for our cache notifications
    If CodeRunning.OnClient Then
      ' re-register for change notifications
      RegisterToObjects()
    End If

    ' if we are a remoted CSLA object, 
    ' we need to restart our channels
    If CodeRunning.OnRemotingClient AndAlso _
      ActivePortal.Busy Then

      ' Runs before channel requests and events are replayed, and only on a remoting client
      ' while a portal call is in progress.
      OnAfterRemotingCall()
      ' The Finally empties both lists even if a publish throws, so the same events are never
      ' replayed on a later deserialization.
      Try
        Dim s As String
        For Each s In mChannelRequests
          RegisterOnClient(s)
        Next

        Dim cpe As Observer.ChannelEvent
        For Each cpe In mChannelEvents
          Observer.EventChannels.Publish(cpe)
        Next
      Finally
        ' clean up the pending events and requests
        mChannelEvents.Clear()
        mChannelRequests.Clear()
      End Try

    End If

    ' Called last, after base deserialization, re-registration and channel replay.
    OnDeserialized()

  End Sub

  Protected Overridable Sub OnAfterRemotingCall()
  End Sub

  Protected Overridable Sub OnDeserialized()
  End Sub

#End Region

#Region " Object Graph management "

  ''' <summary>
  ''' Registers this business object and its child objects 
  ''' with the Cache object so that they may receive updates 
  ''' when events occur in other objects.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Sub RegisterToObjects()

    ' auto-register with objects this object uses
    ObserverHelper.RegisterToObjects(Me)
    ' Besides the helper's auto-registration, this object registers itself with the shared cache
    ' so the cache's events reach Notification.
    ActiveCache.Instance.Register(Me)

    OnRegisterToObjects()

  End Sub

  ''' <summary>
  ''' Inheriting classes must implement any registration with
  ''' the Cache object which is not covered by the auto-registration
  ''' logic in this business object and its children.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overridable Sub OnRegisterToObjects()
  End Sub

  ''' <summary>
  ''' Unregisters this business object and its child business objects 
  ''' from the Cache object so that they no longer receive updates 
  ''' when events occur in other objects.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Sub UnregisterFromObjects()

    ' auto-unregister from business objects this object uses
    ObserverHelper.UnregisterFromObjects(Me)
    ' Undoes RegisterToObjects, including the cache registration, before the derived hook runs.
    ActiveCache.Instance.Unregister(Me)

    OnUnregisterFromObjects()

  End Sub

  ''' <summary>
  ''' Inheriting classes must implement any unregistration with
  ''' the Cache object which is not covered by the auto-unregistration
  ''' logic in this business object and its children.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overridable Sub OnUnregisterFromObjects()
  End Sub

#End Region

#Region " Save "

  ''' <summary>
  ''' Saves the object to the database.
  ''' </summary>
  ''' <remarks>
  ''' Checks object validity before saving.
  ''' </remarks>
  Public Overrides Function Save() As BusinessBase

    ' Checks run in order: a child object raises NotSupportedException, an object still in an
    ' edit raises ApplicationException, and an invalid one raises ValidationException.
    If IsChild Then
      Throw New NotSupportedException(CSLA.Resources.Strings.GetResourceString("NoSaveChildException"))
    End If
    If EditLevel > 0 Then
      Throw New ApplicationException(CSLA.Resources.Strings.GetResourceString("NoSaveEditingException"))
    End If
    If Not IsValid Then
      Throw New ValidationException(CSLA.Resources.Strings.GetResourceString("NoSaveInvalidException"))
    End If

    ' An unchanged object skips the portal and returns itself; otherwise the result comes from
    ' ActivePortal.Update rather than Me.
    If IsDirty Then
      Return CType(ActivePortal.Update(Me), BusinessBase)
    Else
      Return Me
    End If

  End Function

#End Region

#Region " Data Port Overrides "

  ''' <summary>
  ''' Only server-side work: the client exits at once.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvoke(e As DataPortalEventArgs)
    If CodeRunning.OnClient Then Exit Sub

    ' The transfer buffer is prepared first so FetchCacheObjects on the next line can queue its
    ' fetchers into it.
    If ActiveTransferBuffer.GetTransferBuffer IsNot Nothing Then
      ActiveTransferBuffer.Current.SetupOnServer()
    End If

    FetchCacheObjects()
  End Sub

  ''' <summary>
  ''' Releases the server-side transfer buffer once the portal call is done; the client does
  ''' nothing.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As DataPortalEventArgs)
    If CodeRunning.OnClient Then Exit Sub

    If ActiveTransferBuffer.GetTransferBuffer IsNot Nothing Then
      ActiveTransferBuffer.Current.CleanupOnServer()
    End If
  End Sub

#End Region

End Class
