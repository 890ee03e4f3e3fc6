' Keeps a process-wide cache of objects keyed by the CacheObjectFetcher delegate that produces
' them. An object is fetched on first request, and entries are refreshed once their age passes an
' expiration set by a CacheFetcher attribute on the delegate's method. Each entry is a CacheInfo
' holding the fetcher, the value, the time it was last set, and the subscribe and notify channel
' names. Reads go through the default Get property, which on the client first refreshes expired
' entries. Channel notifications refetch subscribed entries, and the Friend members let other
' framework code see stale or held fetchers and push values in bulk.
Imports Observer

Public Class ActiveCache
	Inherits ActiveReadOnlyBase

       ''' <summary>
       ''' This is the single shared instance; the constructor is Protected, so outside code goes
       ''' through Instance.
       ''' </summary>
       Public Shared ReadOnly Instance As New ActiveCache()

       ''' <summary>
       ''' Maps each fetcher delegate to its CacheInfo; GetInfo creates the entries lazily.
       ''' </summary>
       Private mCacheInfos As New Hashtable()
       ''' <summary>
       ''' Holds the fetchers that have had a value stored through AddCacheObject; IsCached and
       ''' Fetched read this list, not mCacheInfos.
       ''' </summary>
       Private mFetched As New ArrayList()

       Protected Sub New()

       End Sub

       Default Public Property [Get](ByVal Fetcher As CacheObjectFetcher) As Object

           Get

               ' As long as we're a client and running we should check for
               '  expired items because the purposeful use of Get, so
               '  they'll be fresh. We exclude the ActivePortal.Busy case
               '  because the DoWork method will check the cache at the
               '  beginning of each call
               If CodeRunning.OnClient AndAlso Not ActivePortal.Busy Then
                   FetchExpired()
               End If

               ' The key test must come before any GetInfo call, because GetInfo adds an empty
               ' entry and would make the key present.
               If mCacheInfos.ContainsKey(Fetcher) Then

                   Return (GetInfo(Fetcher).Value)

               Else

                   ActiveLog.Current.Log( _
                       "Fetching cache object for " & Fetcher.Method.Name, "", 0, 0)

                   Dim Value As Object
                   ' InvokeFetcher goes through GetInfo, so the entry and any channel subscription
                   ' are created here, before the value is stored.
                   Value = InvokeFetcher(Fetcher)
                   AddCacheObject(Fetcher, Value)

                   ActiveLog.Current.Log( _
                       "Updated " & GetInfo(Fetcher).Value?.GetType.Name & _
                       " in cache for " & Fetcher.Method.Name, "", 0, 0)

                   Return Value

               End If

           End Get

           Set(ByVal Value As Object)

               ' Check the value agains what we have cached
               If mCacheInfos.ContainsKey(Fetcher) Then

                   ' If we have this fetcher cached alreay, check for a change in value
                   If Not GetInfo(Fetcher).Value Is Value Then
                       ' Storing the same instance again is skipped, so the fetch time recorded by
                       ' the CacheInfo.Value setter is not reset.
                       GetInfo(Fetcher).Value = Value
                   End If

               Else

                   AddCacheObject(Fetcher, Value)

               End If

           End Set

       End Property

       Private Function InvokeFetcher(ByVal Fetcher As CacheObjectFetcher) As Object

           Return GetInfo(Fetcher).Fetcher.Invoke

       End Function

       ''' <summary>
       ''' Refetches each entry that reports expiry and stores the result through the Get setter.
       ''' Only existing keys are assigned, so the table gains no keys while its keys are
       ''' enumerated.
       ''' </summary>
       Private Sub FetchExpired()

           Dim Fetcher As CacheObjectFetcher
           For Each Fetcher In mCacheInfos.Keys

               If GetInfo(Fetcher).Expired Then

                   ' Request a new object
                   ActiveLog.Current.Log( _
                       "Fetching " & GetInfo(Fetcher).Value?.GetType.Name & _
                       " for " & Fetcher.Method.Name & _
                       " due to expiration", "", 0, 0)

                   Instance.Get(Fetcher) = InvokeFetcher(Fetcher)
                   ActiveLog.Current.Log( _
                       "Updated " & GetInfo(Fetcher).Value?.GetType.Name & _
                       " in cache for " & Fetcher.Method.Name, "", 0, 0)

               End If

           Next

       End Sub

       ''' <summary>
       ''' Returns the CacheInfo for a fetcher, building it on first use from the first CacheFetcher
       ''' attribute on the delegate's method. Without that attribute the entry gets expiration -1
       ''' and no channels, so it never expires.
       ''' </summary>
       Private Function GetInfo(ByVal Fetcher As CacheObjectFetcher) As CacheInfo
           ' Set up to use subscriptions if so we need it

           If Not mCacheInfos.ContainsKey(Fetcher) Then

               Dim Attrib As CacheFetcher
               Attrib = GetAttribute(Fetcher)

               If Not Attrib Is Nothing Then

                   ' Add a CacheInfo for the Expiration and Subscription
                   mCacheInfos.Add( _
                       Fetcher, _
                       New CacheInfo( _
                           Fetcher, Nothing, _
                           Attrib.ExpirationSeconds, _
                           Attrib.SubscribeEvent, _
                           Attrib.NotifyEvent))

                   ' Request notification on the channel if requested
                   If Not Attrib.SubscribeEvent = "" Then
                       RegisterToChannel(Attrib.SubscribeEvent)
                   End If

               Else

                   ' Add a minimal CacheInfo if there's no need for expiration or subscriptions
                   mCacheInfos.Add( _
                       Fetcher, _
                       New CacheInfo( _
                           Fetcher, Nothing, -1, "", ""))

               End If

           End If

           Return CType(mCacheInfos(Fetcher), CacheInfo)

       End Function

       Private Sub AddCacheObject(ByVal Fetcher As CacheObjectFetcher, ByVal Value As Object)

           GetInfo(Fetcher).Value = Value

           If Not mFetched.Contains(Fetcher) Then

               mFetched.Add(Fetcher)

           End If

       End Sub

       Private Function GetAttribute(ByVal Fetcher As CacheObjectFetcher) As CacheFetcher

           Dim Attrib As System.Attribute
           ' The False argument means only attributes declared directly on the method are
           ' searched, and only the first one found is used.
           For Each Attrib In Fetcher.Method.GetCustomAttributes(GetType(CacheFetcher), False)

               Return CType(Attrib, CacheFetcher)

           Next

           Return Nothing

       End Function

       Public Function IsCached(ByVal Fetcher As CacheObjectFetcher) As Boolean

           Return mFetched.Contains(Fetcher)

       End Function

       Friend ReadOnly Property Fetched() As ArrayList

           Get

               ' Returns the live list itself, not a copy, so callers see later additions.
               Return mFetched

           End Get

       End Property

       ''' <summary>
       ''' Lists and logs the expired fetchers without refetching them, unlike FetchExpired.
       ''' </summary>
       Friend ReadOnly Property Expired() As ArrayList

           Get

               Dim Fetchers As New ArrayList
               Dim Fetcher As CacheObjectFetcher
               For Each Fetcher In mCacheInfos.Keys

                   If GetInfo(Fetcher).Expired Then

                       Fetchers.Add(Fetcher)
                       ActiveLog.Current.Log( _
                           "Requesting " & GetInfo(Fetcher).Value?.GetType.Name & _
                           " for " & Fetcher.Method.Name & _
                           " due to expiration", "", 0, 0)

                   End If

               Next

               Return Fetchers

           End Get

       End Property

       ''' <summary>
       ''' Applies each fetcher-to-value pair through the Get setter, which creates missing entries
       ''' and records them as fetched.
       ''' </summary>
       Friend Sub UpdateCache(ByVal CacheObjects As Hashtable)

           Dim Fetcher As CacheObjectFetcher
           For Each Fetcher In CacheObjects.Keys

               Instance.Get(Fetcher) = CacheObjects(Fetcher)
               ActiveLog.Current.Log( _
                   "Updated " & CacheObjects(Fetcher)?.GetType.Name & _
                   " in cache for " & Fetcher.Method.Name, "", 0, 0)

           Next

       End Sub

       ''' <summary>
       ''' Refetches each entry subscribed to the event's channel, but only entries that already
       ''' hold a value, so a notification never causes a first fetch. When the entry names a
       ''' NotifyEvent, the new value is published there. Info.Value is set directly, skipping the
       ''' Get setter's same-instance check.
       ''' </summary>
       Protected Overrides Sub ChannelNotification(ByVal Evt As Observer.ChannelEvent)

           Dim Info As CacheInfo
           For Each Info In mCacheInfos.Values

               If Info.SubscribeEvent = Evt.Channel Then

                   Dim Value As Object
                   Value = Info.Value

                   If Not Value Is Nothing Then

                       Info.Value = InvokeFetcher(Info.Fetcher)
                       If Not Info.NotifyEvent = "" Then
                           NotifyEvent(Info.NotifyEvent, Info.Value)
                       End If

                   End If

               End If

           Next

       End Sub

       Friend Class CacheInfo

           Private mFetcher As CacheObjectFetcher = Nothing
           Private mValue As Object = Nothing
           Private mExpirationSeconds As Long = -1
           ''' <summary>
           ''' Set at construction and again on every Value assignment; Expired measures the age
           ''' from this time.
           ''' </summary>
           Private mTimeWhenFetched As DateTime = Now
           Private mSubscribeEvent As String = ""
           Private mNotifyEvent As String = ""

           Public ReadOnly Property Fetcher() As CacheObjectFetcher

               Get

                   Return mFetcher

               End Get

           End Property

           Public Property Value() As Object

               Get

                   Return mValue

               End Get

               Set(ByVal Value As Object)

                   mValue = Value
                   mTimeWhenFetched = Now

               End Set

           End Property

           Public ReadOnly Property ExpirationSeconds() As Long

               Get

                   Return mExpirationSeconds

               End Get

           End Property

           Public Function Expired() As Boolean

               ' Only positive expirations apply, so -1 or 0 never expires. With 60 seconds,
               ' DateDiff gives 60 exactly one minute after the last set, which is not greater, so
               ' the entry counts as expired from 61 seconds on.
               Return mExpirationSeconds > 0 AndAlso DateDiff(DateInterval.Second, mTimeWhenFetched, Now) > mExpirationSeconds

           End Function

           Public ReadOnly Property SubscribeEvent() As String

               Get

                   Return mSubscribeEvent

               End Get

           End Property

           Public ReadOnly Property NotifyEvent() As String

               Get

                   Return mNotifyEvent

               End Get

           End Property

           ''' <summary>
           ''' The constructor stores Value without touching mTimeWhenFetched, so the age counts
           ''' from construction.
           ''' </summary>
           Public Sub New(ByVal CacheFetcher As CacheObjectFetcher, ByVal Value As Object, Optional ByVal ExpireSeconds As Long = -1, Optional ByVal SubscribeEventName As String = "", Optional ByVal NotifyEventName As String = "")

               mFetcher = CacheFetcher
               mValue = Value
               mExpirationSeconds = ExpireSeconds
               mSubscribeEvent = SubscribeEventName
               mNotifyEvent = NotifyEventName

           End Sub

       End Class

   End Class
