Imports CSLA.Validation
Imports CSLA.Security
Imports CSLA.Data
Imports Observer
Imports CSLA.Utility
Imports CSLA.Core
Imports System.Runtime.Serialization
Imports CSLA.Server

''' <summary>
''' Editable collection base with the same observer queue, cache usage table and channel replay as
''' the single-object base, plus wiring that makes the collection observe each item it holds.
''' Adding an item registers the collection with it, removing unregisters, and item IsDirty or
''' IsValid events are re-raised with the collection's aggregate values. After deserialization
''' each child is given this collection as its parent again.
''' </summary>
<Serializable()> _
Public Class ActiveBusinessCollectionBase
  Inherits BusinessCollectionBase
  Implements IEditableBusinessObject

#Region " Cache Management "

  ' track what objects we are using in the cache
  <NotUndoable()> _
  Protected Shared mCacheUsages As New Collections.Hashtable

  ''' <summary>
  ''' Like mCacheUsages above, this is one shared field for all derived collections.
  ''' </summary>
  Protected Shared DataPortal As ActivePortal = ActivePortal.Instance

  ''' <summary>
  ''' Called from the constructor only on the server, and again on every data portal invoke.
  ''' </summary>
  Protected Friend Overridable Sub FetchCacheObjects()
  End Sub

  ''' <summary>
  ''' Does nothing unless a transfer buffer exists for the current call.
  ''' </summary>
  Protected Shared Sub FetchCacheObject(ByVal Fetcher As CacheObjectFetcher)
    If ActiveTransferBuffer.GetTransferBuffer IsNot Nothing Then
      ActiveTransferBuffer.Current.Fetch(Fetcher)
    End If
  End Sub

  ''' <summary>
  ''' The first NotifyEvent given for a fetcher is kept; later calls only read the cache.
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
  ''' Throws InvalidCastException if the cached object is not an ActiveLookup.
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
      Return MyBase.IsChild
    End Get
  End Property

  ''' <summary>
  ''' Shadows the base property to make it public, returning the same value as the interface
  ''' member above.
  ''' </summary>
  Public Shadows ReadOnly Property IsChild() As Boolean
    Get
      Return MyBase.IsChild
    End Get
  End Property
#End Region

#Region " Constuctor "

  ''' <summary>
  ''' When set False by a derived class, list changes no longer raise IsDirty from OnListChanged.
  ''' </summary>
  Protected mFireIsDirtyOnListChanged As Boolean = True

  ''' <summary>
  ''' Unlike the single-object base, cache objects are fetched at construction only on the server.
  ''' </summary>
  Protected Sub New()
    If CodeRunning.OnServer Then
      FetchCacheObjects()
    End If

  End Sub

#End Region

#Region " Enhanced List Management "

  Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
    MyBase.OnInsertComplete(index, value)

    ' Every inserted item must implement IObservable, or the CType throws InvalidCastException
    ' after the insert has completed.
    CType(value, Observer.IObservable).Register(Me)

  End Sub

  Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
    MyBase.OnRemoveComplete(index, value)

    ' Removal stops the collection from hearing the item's events.
    CType(value, Observer.IObservable).Unregister(Me)

  End Sub

#End Region

#Region " OnListChanged Handler "

  Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)

    MyBase.OnListChanged(e)

    ' Fires IsDirty on every list change, including resets and item changes.
    If mFireIsDirtyOnListChanged Then
      NotifyEvent(BusinessEvents.IsDirty, IsDirty)
    End If

  End Sub

#End Region

#Region " Property Notification "

  ''' <summary>
  ''' Not serialized, so after deserialization these are Nothing until first use, hence the
  ''' Nothing checks below.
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
  ''' True while NotifyObserversNow walks the observer list; Register, Unregister and
  ''' NotifyObservers defer work while it is set.
  ''' </summary>
  <NotUndoable()> _
  Private mNotifying As Boolean = False


  ''' <summary>
  ''' Adds are deferred during a notification pass so the running For Each is not disturbed;
  ''' duplicates are ignored.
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
  ''' Removal is deferred during a notification pass; unknown observers are ignored.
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

  Private Sub Notification(ByVal Evt As Observer.EventBase) Implements Observer.IObserver.Notification

    OnNotification(Evt)

    ' An event counts as coming from an owned object if its source is a BusinessBase held in
    ' this list or an auto-observed child; cache events get no special handling here.
    If (TypeOf Evt.Source Is BusinessBase AndAlso Me.Contains(CType(Evt.Source, BusinessBase))) _
          OrElse ObserverHelper.AutoObserveChild(Me, Evt.Source) Then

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

    End If

  End Sub

  Protected Overridable Sub OnNotification(ByVal Evt As Observer.EventBase)

  End Sub

  Private Sub NotifyObserversNow(ByVal Evt As Observer.EventBase)

    ' Re-entry is blocked; NotifyObservers queues events raised during a pass instead.
    If mNotifying Then Exit Sub
    mNotifying = True

    If mRegisterQueue Is Nothing Then
      mRegisterQueue = New ArrayList
    End If
    If mUnregisterQueue Is Nothing Then
      mUnregisterQueue = New ArrayList
    End If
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
      ' Queued additions apply before removals, so an observer added and removed in the same
      ' pass ends up removed.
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
      ' The Finally clears the queues and resets the flag even if an observer throws.
      mUnregisterQueue.Clear()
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

    If mNotifyQueue Is Nothing Then
      mNotifyQueue = New Queue
    End If
    mNotifyQueue.Enqueue(Evt)

    ' Events raised while a pass is running stay queued and are drained in order by the
    ' outermost call.
    If Not mNotifying Then
      Do While mNotifyQueue.Count > 0
        NotifyObserversNow(CType(mNotifyQueue.Dequeue, Observer.EventBase))
      Loop
    End If

  End Sub

  ''' <summary>
  ''' The collection is the event source, so a parent observing it can recognise it as a child.
  ''' </summary>
  Protected Sub NotifyEvent(ByVal Name As String, ByVal Value As Object)

    NotifyObservers(New Observer.ObserverEvent(Me, Name, Value))

  End Sub

#End Region

#Region " Channel-Based Events "

  ''' <summary>
  ''' The last two are serialized so server-side channel requests and events reach the client for
  ''' replay in Deserialized; the registrations are not, since a new copy is on no channel.
  ''' </summary>
  <NonSerialized(), NotUndoable()> _
  Private mChannelRegistrations As New ArrayList
  <NotUndoable()> _
  Private mChannelEvents As New ArrayList
  <NotUndoable()> _
  Private mChannelRequests As New ArrayList

  Protected Sub PublishToChannel(ByVal Channel As String, ByVal Name As String, ByVal Value As Object)

    Dim rData As New Observer.ChannelEvent(Me, Channel, Name, Value)
    ' On the server the event is held for replay rather than published.
    If CodeRunning.OnServer Then
      mChannelEvents.Add(rData)
    Else
      Observer.EventChannels.Publish(rData)
    End If

  End Sub

  ''' <summary>
  ''' Server requests are stored once each and applied on the client after deserialization.
  ''' </summary>
  Protected Sub RegisterToChannel(ByVal Channel As String)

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
    ' Prevents double registration of one channel.
    If Not mChannelRegistrations.Contains(Channel) Then
      Observer.EventChannels.Register(Channel, Me)
      mChannelRegistrations.Add(Channel)
    End If

  End Sub

  ''' <summary>
  ''' Unregisters every recorded channel, then clears the list so repeat calls do nothing.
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
  ''' Standard dispose pattern; finalization is suppressed after cleanup.
  ''' </summary>
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Private disposed As Boolean = False ' have we been disposed?

  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

    If Not Me.disposed Then
      If disposing Then
        ' dispose owned child objects
        Dim obj As Object
        ' Each disposable item in the list is disposed before the helper disposes any other
        ' owned children.
        For Each obj In Me.InnerList
          If TypeOf obj Is IDisposable Then
            CType(obj, IDisposable).Dispose()
          End If
        Next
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
    ' Set whether or not disposing was True, so cleanup runs at most once.
    Me.disposed = True

  End Sub

#End Region

#Region " Object Serialization "

  Protected Friend Overloads Sub DumpSerializedState(ByVal Header As String, Optional ByVal Binary As Boolean = False)
    SerializedState.Dump(Me, Header, Binary)
  End Sub

  ''' <summary>
  ''' Sealed so the order is fixed; derived classes use OnAfterRemotingCall and OnDeserialized.
  ''' </summary>
  Protected NotOverridable Overrides Sub Deserialized()

    MyBase.Deserialized()

    ' if we are a client-side object, we need to re-register
    ' for our cache notifications
    If CodeRunning.OnClient Then
      ' re-register for change notifications
      RegisterToObjects()
    End If

    ' Every item is cast to BusinessBase and given this collection as its parent again; a
    ' non-BusinessBase item would throw InvalidCastException here.
    For Each child As BusinessBase In Me.List
      child.SetParent(Me)
    Next

    ' if we are a remoted CSLA object, 
    ' we need to restart our channels
    If CodeRunning.OnRemotingClient AndAlso _
      ActivePortal.Busy Then

      ' Only on a remoting client during a portal call, before replaying stored channel work.
      OnAfterRemotingCall()
      ' The Finally empties both lists even if a publish fails, so nothing is replayed twice.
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

    ' Runs after parent links and channel replay are restored.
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
  ''' so that they may receive updates 
  ''' when events occur in other objects.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Sub RegisterToObjects()

    ' auto-register with objects this object uses
    ObserverHelper.RegisterToObjects(Me)

    ' Unlike the single-object base, this does not register with ActiveCache, so cache events
    ' come only through what the helper and the derived hook set up.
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
  ''' so that they no longer receive updates 
  ''' when events occur in other objects.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Sub UnregisterFromObjects()

    ' auto-unregister from business objects this object uses
    ObserverHelper.UnregisterFromObjects(Me)

    ' Mirrors RegisterToObjects: helper unregistration, then the derived hook.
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

#Region " Data Port Overrides "

  ''' <summary>
  ''' The transfer buffer is set up before FetchCacheObjects so derived fetchers can queue into
  ''' it.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvoke(e As DataPortalEventArgs)
    If ActiveTransferBuffer.GetTransferBuffer IsNot Nothing Then
      ActiveTransferBuffer.Current.SetupOnServer()
    End If

    FetchCacheObjects()
  End Sub

  ''' <summary>
  ''' The client exits at once; on the server the transfer buffer is cleaned up after the call.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As DataPortalEventArgs)
    If CodeRunning.OnClient Then Exit Sub

    If ActiveTransferBuffer.GetTransferBuffer IsNot Nothing Then
      ActiveTransferBuffer.Current.CleanupOnServer()
    End If
  End Sub

#End Region

End Class
