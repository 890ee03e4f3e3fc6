''' <summary>
''' Lends ActiveBusinessBase's re-entrancy-safe observer queue to the read-only bases, which cannot
''' inherit it; the events it passes on keep the read-only object as their source.
''' </summary>
<Serializable()> _
Friend Class ObserverQueue
  Inherits ActiveBusinessBase

  Friend Sub Notify(ByVal Evt As Observer.EventBase)
    NotifyObservers(Evt)
  End Sub

End Class

''' <summary>
''' Read-only object that observers can watch and that can listen on event channels.
''' </summary>
<Serializable()> _
Public Class ActiveReadOnlyBase
  Inherits ReadOnlyBase
  Implements Observer.IObservable, Observer.ISubscriber, Observer.IPublisher

  Private mObservers As New ObserverQueue

  Protected Sub New()
  End Sub

  Public Sub Register(ByVal Observer As Observer.IObserver) Implements Observer.IObservable.Register
    mObservers.Register(Observer)
  End Sub

  Public Sub Unregister(ByVal Observer As Observer.IObserver) Implements Observer.IObservable.Unregister
    mObservers.Unregister(Observer)
  End Sub

  Protected Sub NotifyEvent(ByVal Name As String, ByVal Value As Object)
    mObservers.Notify(New Observer.ObserverEvent(Me, Name, Value))
  End Sub

  Protected Sub RegisterToChannel(ByVal Channel As String)
    Observer.EventChannels.Register(Channel, Me)
  End Sub

  Protected Overridable Sub ChannelNotification(ByVal Evt As Observer.ChannelEvent)
  End Sub

  Private Sub ISubscriber_ChannelNotification(ByVal Evt As Observer.ChannelEvent) Implements Observer.ISubscriber.ChannelNotification
    ChannelNotification(Evt)
  End Sub

End Class

''' <summary>
''' Read-only list that observers can watch and that can listen on event channels.
''' </summary>
<Serializable()> _
Public Class ActiveReadOnlyCollectionBase
  Inherits ReadOnlyCollectionBase
  Implements Observer.IObservable, Observer.ISubscriber, Observer.IPublisher, IDisposable

  Private mObservers As New ObserverQueue

  Protected Sub New()
  End Sub

  Public Sub Register(ByVal Observer As Observer.IObserver) Implements Observer.IObservable.Register
    mObservers.Register(Observer)
  End Sub

  Public Sub Unregister(ByVal Observer As Observer.IObserver) Implements Observer.IObservable.Unregister
    mObservers.Unregister(Observer)
  End Sub

  Protected Sub NotifyEvent(ByVal Name As String, ByVal Value As Object)
    mObservers.Notify(New Observer.ObserverEvent(Me, Name, Value))
  End Sub

  Protected Sub RegisterToChannel(ByVal Channel As String)
    Observer.EventChannels.Register(Channel, Me)
  End Sub

  Protected Overridable Sub ChannelNotification(ByVal Evt As Observer.ChannelEvent)
  End Sub

  Private Sub ISubscriber_ChannelNotification(ByVal Evt As Observer.ChannelEvent) Implements Observer.ISubscriber.ChannelNotification
    ChannelNotification(Evt)
  End Sub

  ''' <summary>
  ''' Drops the observers and leaves every event channel.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    mObservers.Dispose()
    Observer.EventChannels.UnregisterAll(Me)
  End Sub

End Class
