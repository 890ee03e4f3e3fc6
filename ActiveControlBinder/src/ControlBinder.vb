Imports System.ComponentModel
Imports System.Windows.Forms
Imports Observer

''' <summary>
''' Connects controls to an IObservable through connectors filed by event name, so that each
''' notification reaches only the connectors filed under that name. It also fans refresh, enable
''' and error display out to every connector. A control that is itself an IActiveBinder gets
''' these calls passed on to it, which lets binders nest.
''' </summary>
Public Class ControlBinder
    Implements IDisposable, IObserver

    ''' <summary>
    ''' Raised once per connector entry that Notification refreshes, so one notification can
    ''' raise it several times, always with the event's source and name.
    ''' </summary>
    Public Event ValueChanged(ByVal Source As Object, ByVal Name As String)

    ''' <summary>
    ''' Maps an event name String to an ArrayList of ConnectorBase. One connector can sit under
    ''' several names, so loops over Values can reach the same connector more than once.
    ''' </summary>
    Private mEventBindings As New Hashtable
    ''' <summary>
    ''' Set only by the constructors, which register with it at once, and unregistered in
    ''' Dispose.
    ''' </summary>
    Private mObservable As IObservable = Nothing
    ''' <summary>
    ''' Optional; when Nothing, DisplayErrors and HandleErrorProvider return without doing
    ''' anything.
    ''' </summary>
    Private mErrorProvider As ErrorProvider = Nothing
    ''' <summary>
    ''' When True, an "IsDirty" notification refreshes every connector instead of only those
    ''' filed under that name.
    ''' </summary>
    Private mRefreshAllOnIsDirty As Boolean = False
    ''' <summary>
    ''' Gates Notification and is pushed to the connectors by the Enabled setter.
    ''' </summary>
    Private mEnabled As Boolean = True

    Public ReadOnly Property Observable() As IObservable
        Get
            Return mObservable
        End Get
    End Property

    Public ReadOnly Property ErrorProvider() As ErrorProvider
        Get
            Return mErrorProvider
        End Get
    End Property

    Public ReadOnly Property RefreshAllOnIsDirty() As Boolean
        Get
            Return mRefreshAllOnIsDirty
        End Get
    End Property

    ''' <summary>
    ''' Registration happens before any Add, so a notification arriving now finds an empty map
    ''' and changes nothing; Observable must not be Nothing or Register throws.
    ''' </summary>
    Public Sub New(ByVal Observable As IObservable)
        mObservable = Observable
        mObservable.Register(Me)
    End Sub

    ''' <summary>
    ''' This overload and the next take the same arguments in swapped order, so either the error
    ''' provider or the refresh flag can be left out.
    ''' </summary>
    Public Sub New(ByVal Observable As IObservable, ByVal ErrProvider As ErrorProvider, Optional ByVal RefreshAllOnIsDirty As Boolean = False)
        mObservable = Observable
        mObservable.Register(Me)
        mErrorProvider = ErrProvider
        mRefreshAllOnIsDirty = RefreshAllOnIsDirty
    End Sub

    Public Sub New(ByVal Observable As IObservable, ByVal RefreshAllOnIsDirty As Boolean, Optional ByVal ErrProvider As ErrorProvider = Nothing)
        mObservable = Observable
        mObservable.Register(Me)
        mErrorProvider = ErrProvider
        mRefreshAllOnIsDirty = RefreshAllOnIsDirty
    End Sub

    ''' <summary>
    ''' The full ObservableProperty string is the binding key, so a notification must carry
    ''' exactly that name to reach this connector. BinderHelper derives the owner and the name
    ''' passed to the connector from that same string.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.TextBox, Optional ByVal FormatString As String = "", Optional ByVal ActiveOnlyOnLeave As Boolean = False) As TextBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim TBC As New TextBoxConnector(Owner, ChangedEvent, Control, FormatString, ActiveOnlyOnLeave)
        AddBinding(ObservableProperty, TBC)
        Return TBC
    End Function

    ''' <summary>
    ''' ObservableEvent is a comma list whose entries are trimmed and filed separately, so
    ''' "Price, Qty" adds the keys "Price" and "Qty". ObservableProperty itself is not filed
    ''' unless it appears in the list.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.TextBox, Optional ByVal FormatString As String = "", Optional ByVal ActiveOnlyOnLeave As Boolean = False) As TextBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim TBC As New TextBoxConnector(Owner, ChangedEvent, Control, FormatString, ActiveOnlyOnLeave)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, TBC)
        Next
        Return TBC
    End Function

    ''' <summary>
    ''' Unlike the overloads without a parse handler, ActiveOnlyOnLeave defaults to True here.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.TextBox, ByVal ParseHandler As System.Windows.Forms.ConvertEventHandler, Optional ByVal FormatString As String = "", Optional ByVal ActiveOnlyOnLeave As Boolean = True) As TextBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim TBC As New TextBoxConnector(Owner, ChangedEvent, Control, ParseHandler, FormatString, ActiveOnlyOnLeave)
        AddBinding(ObservableProperty, TBC)
        Return TBC
    End Function

    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.TextBox, ByVal ParseHandler As System.Windows.Forms.ConvertEventHandler, Optional ByVal FormatString As String = "", Optional ByVal ActiveOnlyOnLeave As Boolean = True) As TextBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim TBC As New TextBoxConnector(Owner, ChangedEvent, Control, ParseHandler, FormatString, ActiveOnlyOnLeave)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, TBC)
        Next
        Return TBC
    End Function

    ''' <summary>
    ''' The format handler takes the place of the format string; ActiveOnlyOnLeave still
    ''' defaults to True.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.TextBox, ByVal ParseHandler As System.Windows.Forms.ConvertEventHandler, ByVal FormatHandler As System.Windows.Forms.ConvertEventHandler, Optional ByVal ActiveOnlyOnLeave As Boolean = True) As TextBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim TBC As New TextBoxConnector(Owner, ChangedEvent, Control, ParseHandler, FormatHandler, ActiveOnlyOnLeave)
        AddBinding(ObservableProperty, TBC)
        Return TBC
    End Function

    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.TextBox, ByVal ParseHandler As System.Windows.Forms.ConvertEventHandler, ByVal FormatHandler As System.Windows.Forms.ConvertEventHandler, Optional ByVal ActiveOnlyOnLeave As Boolean = True) As TextBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim TBC As New TextBoxConnector(Owner, ChangedEvent, Control, ParseHandler, FormatHandler, ActiveOnlyOnLeave)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, TBC)
        Next
        Return TBC
    End Function

    ''' <summary>
    ''' The connector is filed under the property and, when ReloadEvent is not empty, also under
    ''' ReloadEvent. ReloadEvent is filed as one key and is not split on commas.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.ComboBox, ByVal LoadProperty As String, Optional ByVal ReloadEvent As String = "", Optional ByVal ExtraItems() As ExtraItem = Nothing) As ComboBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New ComboBoxConnector(Owner, ChangedEvent, Control, LoadProperty, ReloadEvent, ExtraItems)
        AddBinding(ObservableProperty, CBC)
        If ReloadEvent <> "" Then AddBinding(ReloadEvent, CBC)
        Return CBC
    End Function

    ''' <summary>
    ''' The ReloadEvent key is added after the comma list, so a name in both places files the
    ''' connector twice and it is notified twice.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.ComboBox, ByVal LoadProperty As String, Optional ByVal ReloadEvent As String = "", Optional ByVal ExtraItems() As ExtraItem = Nothing) As ComboBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New ComboBoxConnector(Owner, ChangedEvent, Control, LoadProperty, ReloadEvent, ExtraItems)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, CBC)
        Next
        If ReloadEvent <> "" Then AddBinding(ReloadEvent, CBC)
        Return CBC
    End Function

    ''' <summary>
    ''' Same filing as the combo box overload: under the property, plus ReloadEvent when that is
    ''' not empty.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.ListBox, ByVal LoadProperty As String, Optional ByVal ReloadEvent As String = "", Optional ByVal ExtraItems() As ExtraItem = Nothing) As ListBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New ListBoxConnector(Owner, ChangedEvent, Control, LoadProperty, ReloadEvent, ExtraItems)
        AddBinding(ObservableProperty, CBC)
        If ReloadEvent <> "" Then AddBinding(ReloadEvent, CBC)
        Return CBC
    End Function

    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.ListBox, ByVal LoadProperty As String, Optional ByVal ReloadEvent As String = "", Optional ByVal ExtraItems() As ExtraItem = Nothing) As ListBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New ListBoxConnector(Owner, ChangedEvent, Control, LoadProperty, ReloadEvent, ExtraItems)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, CBC)
        Next
        If ReloadEvent <> "" Then AddBinding(ReloadEvent, CBC)
        Return CBC
    End Function

    ''' <summary>
    ''' Filed only under the full ObservableProperty string.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.DateTimePicker) As DateTimePickerConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim DTPC As New DateTimePickerConnector(Owner, ChangedEvent, Control)
        AddBinding(ObservableProperty, DTPC)
        Return DTPC
    End Function

    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.DateTimePicker) As DateTimePickerConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim DTPC As New DateTimePickerConnector(Owner, ChangedEvent, Control)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, DTPC)
        Next
        Return DTPC
    End Function

    ''' <summary>
    ''' Filed only under the full ObservableProperty string, like the date picker overload.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.CheckBox) As CheckBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New CheckBoxConnector(Owner, ChangedEvent, Control)
        AddBinding(ObservableProperty, CBC)
        Return CBC
    End Function

    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.CheckBox) As CheckBoxConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New CheckBoxConnector(Owner, ChangedEvent, Control)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, CBC)
        Next
        Return CBC
    End Function

    Public Overloads Function Add(ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.Button) As ButtonConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New ButtonConnector(Owner, ChangedEvent, Control)
        AddBinding(ObservableProperty, CBC)
        Return CBC
    End Function

    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.Button) As ButtonConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim CBC As New ButtonConnector(Owner, ChangedEvent, Control)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, CBC)
        Next
        Return CBC
    End Function

    ''' <summary>
    ''' Takes the control first and any object as control. ObservableEvent is required and is
    ''' the only source of keys, so the property is notified only if its name is listed.
    ''' </summary>
    Public Overloads Function Add(ByVal Control As Object, ByVal ControlProperty As String, ByVal ObservableEvent As String, ByVal ObservableProperty As String) As GenericConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim GC As New GenericConnector(Owner, ChangedEvent, Control, ControlProperty)
        For Each EventName As String In ObservableEvent.Split(",".ToCharArray)
            AddBinding(EventName.Trim, GC)
        Next
        Return GC
    End Function

    ''' <summary>
    ''' ObservableEvent is filed as one key here and is not split on commas, unlike the other
    ''' overloads.
    ''' </summary>
    Public Overloads Function Add(ByVal ObservableEvent As String, ByVal ObservableProperty As String, ByVal Control As System.Windows.Forms.TreeView, Optional ByVal ExpandAll As Boolean = True) As BrokenRulesTreeViewConnector
        Dim Owner As Object = BinderHelper.GetPropertyOwner(mObservable, ObservableProperty)
        Dim ChangedEvent As String = BinderHelper.GetPropertyName(ObservableProperty)
        Dim BRTVC As New BrokenRulesTreeViewConnector(Owner, ChangedEvent, Control, ExpandAll)
        AddBinding(ObservableEvent, BRTVC)
        Return BRTVC
    End Function

    ''' <summary>
    ''' Creates the list for a new key on first use. It does not check for duplicates, so adding
    ''' the same connector twice under one key makes it run twice per notification.
    ''' </summary>
    Private Function AddBinding(ByVal ObservableEvent As String, ByVal Connector As ConnectorBase) As ConnectorBase
        If Not mEventBindings.ContainsKey(ObservableEvent) Then
            mEventBindings.Add(ObservableEvent, New ArrayList)
        End If
        CType(mEventBindings.Item(ObservableEvent), ArrayList).Add(Connector)
        Return Connector
    End Function

    Public Property Enabled() As Boolean
        Get
            Return mEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' Returns early when the value is unchanged, so connectors whose Enabled was set
            ' on their own keep it until the binder's value actually flips.
            If mEnabled = Value Then Exit Property
            mEnabled = Value
            ' A connector filed under several keys is set once per key, always to the same
            ' value.
            For Each L As ArrayList In mEventBindings.Values
                For Each CN As ConnectorBase In L
                    CN.Enabled = Value
                Next
            Next
        End Set
    End Property

    ''' <summary>
    ''' Moves focus to the first bound control whose property has a broken rule, and returns
    ''' whether one was found. Rules are read by late binding, so the observable needs a
    ''' GetBrokenRulesCollection property that returns a CollectionBase, and each rule needs a
    ''' String "Property".
    ''' </summary>
    Public Function FocusInvalid() As Boolean
        Dim BrkCol As CollectionBase = CType(CallByName(mObservable, "GetBrokenRulesCollection", CallType.Get), CollectionBase)
        Dim BRSelected As Boolean = False
        For Each BR As Object In BrkCol
            ' Matching against PropertyName is an exact, case-sensitive String.Equals; it runs
            ' in rule order and then in Hashtable order, which is unspecified.
            Dim BRName As String = DirectCast(CallByName(BR, "Property", CallType.Get), String)
            For Each BindingList As ArrayList In mEventBindings.Values
                For Each Connector As ConnectorBase In BindingList
                    If Connector.PropertyName.Equals(BRName) Then
                        If TypeOf Connector.Control Is IActiveBinder Then
                            ' A nested binder decides for itself; if it returns False, the
                            ' search goes on to the next connector instead of stopping.
                            BRSelected = CType(Connector.Control, IActiveBinder).FocusInvalid
                        ElseIf TypeOf Connector.Control Is Control Then
                            ' Only a plain Control reached here is selected; a control that is
                            ' neither an IActiveBinder nor a Control is skipped.
                            Connector.SelectControl()
                            BRSelected = True
                            Exit For
                        End If
                    End If
                    ' These three checks break the connector, list and rule loops in turn once
                    ' a control has taken focus.
                    If BRSelected Then Exit For
                Next
                If BRSelected Then Exit For
            Next
            If BRSelected Then Exit For
        Next
        Return BRSelected
    End Function

    ''' <summary>
    ''' Shows the current error text next to every bound Control. It needs both an error
    ''' provider and an observable that implements IDataErrorInfo.
    ''' </summary>
    Public Sub DisplayErrors()
        If mErrorProvider Is Nothing Then Exit Sub
        If Not TypeOf mObservable Is IDataErrorInfo Then Exit Sub
        Dim IDE As IDataErrorInfo = CType(mObservable, IDataErrorInfo)
        ' Errors are always read from mObservable's indexer by the connector's PropertyName,
        ' even when the connector's owner is another object.
        For Each EventName As String In mEventBindings.Keys
            Dim L As ArrayList = CType(mEventBindings.Item(EventName), ArrayList)
            For Each CN As ConnectorBase In L
                If TypeOf CN.Control Is IActiveBinder Then
                    ' Nested binders show errors against their own observable and error
                    ' provider.
                    CType(CN.Control, IActiveBinder).DisplayErrors()
                ElseIf TypeOf CN.Control Is Control Then
                    ' Whatever string the indexer returns replaces the earlier text, and an
                    ' empty string makes the ErrorProvider remove the icon.
                    mErrorProvider.SetError(CType(CN.Control, Control), IDE(CN.PropertyName))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Pushes every bound property value into its control, passing the call on to nested
    ''' binders, then refreshes error icons.
    ''' </summary>
    Public Sub RefreshControls()
        For Each L As ArrayList In mEventBindings.Values
            For Each CN As ConnectorBase In L
                If TypeOf CN.Control Is IActiveBinder Then
                    CType(CN.Control, IActiveBinder).RefreshControls()
                Else
                    CN.PropertyToControl()
                End If
            Next
        Next
        ' Runs after all controls are refreshed, so errors match the values now on screen.
        DisplayErrors()
    End Sub

    ''' <summary>
    ''' The reverse of RefreshControls: writes each control's value back to its property, then
    ''' shows the errors for the new values.
    ''' </summary>
    Public Sub RefreshProperties()
        For Each L As ArrayList In mEventBindings.Values
            For Each CN As ConnectorBase In L
                If TypeOf CN.Control Is IActiveBinder Then
                    CType(CN.Control, IActiveBinder).RefreshProperties()
                Else
                    CN.ControlToProperty()
                End If
            Next
        Next
        DisplayErrors()
    End Sub

    ''' <summary>
    ''' Only ObserverEvent notifications are handled; other EventBase types, and all events
    ''' while disabled, are ignored.
    ''' </summary>
    Public Sub Notification(ByVal Evt As Observer.EventBase) Implements Observer.IObserver.Notification
        If Not mEnabled Then Exit Sub

        If TypeOf Evt Is ObserverEvent Then
            Dim CS As ObserverEvent = CType(Evt, ObserverEvent)
            ' In this mode "IsDirty" refreshes every connector from its property and returns
            ' early, so connectors filed under "IsDirty" itself are not given the event.
            If mRefreshAllOnIsDirty AndAlso CS.Name.Equals("IsDirty") Then
                For Each BL As ArrayList In mEventBindings.Values
                    For Each Connector As ConnectorBase In BL
                        Connector.PropertyToControl()
                        HandleErrorProvider(Connector)
                        ' Raised once per connector entry, so a binder with 10 entries raises
                        ' ValueChanged 10 times for one "IsDirty".
                        RaiseEvent ValueChanged(Evt.Source, CS.Name)
                    Next
                Next
                Exit Sub
            End If

            ' Names with no connectors are ignored.
            If mEventBindings.ContainsKey(CS.Name) Then
                For Each Connector As ConnectorBase In CType(mEventBindings.Item(CS.Name), ArrayList)
                    ' Only the connector whose own PropertyName equals the event name receives
                    ' the event itself. Connectors filed here through an event list or a
                    ' ReloadEvent re-read their property instead, so a connector filed under
                    ' "Price" for property "Total" calls PropertyToControl on a "Price" event.
                    If Connector.PropertyName.Equals(CS.Name) Then
                        Connector.EventToControl(CS)
                    Else
                        Connector.PropertyToControl()
                    End If
                    ' Error text is updated right after each control, before ValueChanged is
                    ' raised, so handlers see the icon already current.
                    HandleErrorProvider(Connector)
                    RaiseEvent ValueChanged(Evt.Source, CS.Name)
                Next
            End If
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Updates the error icon for one connector, under the same preconditions as DisplayErrors.
    ''' </summary>
    Private Sub HandleErrorProvider(ByVal Connector As ConnectorBase)
        If mErrorProvider Is Nothing Then Exit Sub
        If Not TypeOf mObservable Is IDataErrorInfo Then Exit Sub

        ' Unlike DisplayErrors, this does not pass the call on to an IActiveBinder; a nested
        ' binder that is also a Control gets error text from this binder's observable.
        If TypeOf Connector.Control Is Control Then
            Dim IDE As IDataErrorInfo = CType(mObservable, IDataErrorInfo)
            mErrorProvider.SetError(CType(Connector.Control, Control), IDE.Item(Connector.PropertyName))
        End If
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Once True, further Dispose calls do nothing.
    ''' </summary>
    Private disposed As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Connectors are disposed only when disposing is True, but unregistering and clearing the
    ''' map run in either case.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                If mEventBindings IsNot Nothing Then
                    For Each BindingList As ArrayList In mEventBindings.Values
                        For Each Connector As ConnectorBase In BindingList
                            ' A connector filed under several event names is reached once per
                            ' name here.
                            Connector.Dispose()
                        Next
                    Next
                End If
            End If

            If mObservable IsNot Nothing Then
                ' Undoes the Register call made by every constructor.
                mObservable.Unregister(Me)
            End If

            If mEventBindings IsNot Nothing Then
                ' After clearing, refresh, enable and notification loops find no connectors.
                mEventBindings.Clear()
            End If
        End If
        Me.disposed = True
    End Sub

#End Region

End Class
