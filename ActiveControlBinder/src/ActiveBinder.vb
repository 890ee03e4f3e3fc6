Imports System.Windows.Forms
Imports Observer


''' <summary>
''' Contract with four members and no implementation in this file; none of the connector classes
''' below implement it.
''' </summary>
Public Interface IActiveBinder

    Function FocusInvalid() As Boolean

    Sub DisplayErrors()

    Sub RefreshControls()

    Sub RefreshProperties()

End Interface

''' <summary>
''' Takes one string. ListBoxConnector.ControlToProperty passes an extra item's own Text to that
''' item's Callback when the user selects it.
''' </summary>
Public Delegate Sub ExtraItemHandler(ByVal ExtraItemText As String)

''' <summary>
''' Binds any named control property to a named owner property through late-bound CallByName. No
''' control events are hooked, so control-to-property copying happens only when
''' ControlToProperty is called from outside; the owner-to-control direction runs on
''' construction and on observer events.
''' </summary>
Public Class GenericConnector
    Inherits ConnectorBase

    ''' <summary>
    ''' Name of the property read and written on mControl by CallByName. It is never checked for
    ''' existence, so a wrong name surfaces only as a logged exception.
    ''' </summary>
    Private mControlProperty As String
    ''' <summary>
    ''' Set once in the constructor. When True, ControlToProperty returns before touching the
    ''' owner, so the binding is effectively one-way.
    ''' </summary>
    Private mReadOnly As Boolean = False
    '... public interface

    Public Sub New(ByVal PropertyOwner As Object, _
            ByVal PropertyName As String, _
            ByVal Control As Object, _
            ByVal ControlProperty As String)

        MyBase.New(PropertyOwner, PropertyName, Control)

        mControlProperty = ControlProperty

        ' check if property is readonly
        Dim p As Reflection.PropertyInfo
        ' Case-insensitive public instance lookup. If the name is missing, construction fails
        ' here rather than on the first copy.
        p = mPropertyOwner.GetType.GetProperty(PropertyName, _
                    Reflection.BindingFlags.IgnoreCase Or _
                    Reflection.BindingFlags.Public Or _
                    Reflection.BindingFlags.Instance Or _
                    Reflection.BindingFlags.GetField Or _
                    Reflection.BindingFlags.GetProperty)
        If p Is Nothing Then Throw New Exception("Property not found.")
        ' GetSetMethod(False) returns Nothing when there is no public setter, so a property
        ' with only a private setter also counts as read-only.
        If p.GetSetMethod(False) Is Nothing Then
            mReadOnly = True
        End If

        ' Fills the control immediately so it shows the owner's current value before any
        ' change event arrives.
        PropertyToControl()

    End Sub


    Protected Friend Overrides Sub PropertyToControl()
        ' mInEvent is the re-entrancy guard shared with every other copy method. Writing to
        ' the control can raise the control's own change events, and those must not copy back
        ' into the property mid-update.
        If mInEvent Then Exit Sub
        mInEvent = True
        ' Any failure in either CallByName, such as a type mismatch or a bad control property
        ' name, is published on the "Log" channel instead of propagating. The Finally block
        ' always clears the guard.
        Try
            Dim objProperty As Object
            objProperty = CallByName(mPropertyOwner, mPropertyName, CallType.Get)
            CallByName(mControl, mControlProperty, CallType.Set, objProperty)
        Catch exc As System.Exception
            EventChannels.Publish(New ChannelEvent(Me, "Log", "Exception", exc))
        Finally
            mInEvent = False
        End Try
    End Sub

    ''' <summary>
    ''' Unlike PropertyToControl, this returns when the connector is disabled. It ignores Evt
    ''' entirely and re-reads the owner property, so the control always shows the property's
    ''' current value rather than the event payload.
    ''' </summary>
    Protected Friend Overrides Sub EventToControl(ByVal Evt As ObserverEvent)
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        mInEvent = True
        Try
            Dim objProperty As Object
            objProperty = CallByName(mPropertyOwner, mPropertyName, CallType.Get)
            CallByName(mControl, mControlProperty, CallType.Set, objProperty)
        Catch exc As System.Exception
            EventChannels.Publish(New ChannelEvent(Me, "Log", "Exception", exc))
        Finally
            mInEvent = False
        End Try
    End Sub
    Protected Friend Overrides Sub ControlToProperty()
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        ' The read-only check comes before the guard is set, so nothing needs undoing.
        If mReadOnly Then Exit Sub
        mInEvent = True
        Try
            Dim objControl As Object
            ' The raw control value is passed as is; any conversion to the property type is
            ' left to the late-bound setter, and a failure ends in the log publish below.
            objControl = CallByName(mControl, mControlProperty, CallType.Get)
            CallByName(mPropertyOwner, mPropertyName, CallType.Set, objControl)
        Catch exc As System.Exception
            EventChannels.Publish(New ChannelEvent(Me, "Log", "Exception", exc))
        Finally
            mInEvent = False
        End Try
    End Sub
    ''' <summary>
    ''' Intentionally a no-op; GenericConnector has no control type to give focus to.
    ''' </summary>
    Protected Friend Overrides Sub SelectControl()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then
            Try
                If disposing Then

                End If

                Me.disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If

    End Sub
    Private disposed As Boolean = False
End Class

''' <summary>
''' Binds an owner property to the selected text of a ListBox, whose items come from a second
''' owner property (mLoadProperty). Optional extra items are listed first and act as commands
''' that run a callback instead of becoming the property value. A named observer event can
''' trigger a reload of the list.
''' </summary>
Public Class ListBoxConnector
    Inherits ConnectorBase

    Private mListBox As ListBox
    ''' <summary>
    ''' Name of the owner property that supplies the list contents; it must return an Object
    ''' array (String() qualifies through array covariance) for LoadListBox to fill anything.
    ''' </summary>
    Protected mLoadProperty As String = ""
    ''' <summary>
    ''' Observer event name that triggers a reload in EventToControl. With the default "", only
    ''' an event with an empty name would reload.
    ''' </summary>
    Protected mReloadEvent As String = ""
    Protected mExtraItems As ExtraItem()

    '... public interface

    Public Sub New(ByVal PropertyOwner As Object, _
            ByVal PropertyName As String, _
            ByVal Control As ListBox, _
            ByVal LoadProperty As String, _
            Optional ByVal ReloadEvent As String = "", _
            Optional ByVal ExtraItems As ExtraItem() = Nothing)

        MyBase.New(PropertyOwner, PropertyName, Control)

        mListBox = Control
        mLoadProperty = LoadProperty
        mReloadEvent = ReloadEvent
        mExtraItems = ExtraItems

        ' User selection changes flow through SelectedIndexChangedHandler into
        ' ControlToProperty.
        AddHandler mListBox.SelectedIndexChanged, _
            AddressOf SelectedIndexChangedHandler

        ' Items must be loaded before PropertyToControl, because setting ListBox.Text only
        ' selects an item that already exists in Items.
        LoadListBox()
        PropertyToControl()

    End Sub

    Protected Friend Overrides Sub PropertyToControl()
        If mInEvent Then Exit Sub
        mInEvent = True
        Dim objProperty As Object
        objProperty = CallByName(mPropertyOwner, mPropertyName, CallType.Get)
        If Not objProperty Is Nothing Then
            ' Setting Text selects the item whose text matches; a value with no matching item
            ' leaves the list without that item selected. A Nothing property shows as "".
            mListBox.Text = objProperty.ToString
        Else
            mListBox.Text = ""
        End If
        mInEvent = False
    End Sub

    Protected Friend Overrides Sub EventToControl(ByVal Evt As ObserverEvent)

        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub

        ' Reload path: the current text is saved, the items are rebuilt, then the saved text
        ' is written to the owner and read back. The owner's setter can thus accept or adjust
        ' the old selection against the new list before it is redisplayed.
        If Evt.Name = mReloadEvent Then
            Dim strControl As String = mListBox.Text
            LoadListBox()
            ' An empty previous selection is not pushed to the owner, so reloading a blank
            ' list never overwrites the property with "".
            If strControl <> "" Then
                CallByName(mPropertyOwner, mPropertyName, CallType.Set, strControl)
                mListBox.Text = CallByName(mPropertyOwner, mPropertyName, CallType.Get).ToString
            End If
        Else
            mInEvent = True
            ' Non-reload events carry the new value in Evt.Value, which is expected to be
            ' convertible to String.
            mListBox.Text = CType(Evt.Value, String)
            mInEvent = False
        End If
    End Sub
    Protected Friend Overrides Sub ControlToProperty()
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        mInEvent = True
        Try
            Dim booIsExtraItem As Boolean = False
            If Not mExtraItems Is Nothing Then
                Dim ei As ExtraItem
                ' Extra items are matched by text against the selection. The first match runs
                ' its callback and the owner property is not written, so choosing an extra
                ' item never becomes the bound value.
                For Each ei In mExtraItems
                    If ei.Text = mListBox.SelectedItem.ToString Then
                        booIsExtraItem = True
                        ei.Callback.Invoke(ei.Text)
                        Exit For
                    End If
                Next
            End If
            If Not booIsExtraItem Then
                ' The selected item object itself is passed to the setter, not its string
                ' form.
                CallByName(mPropertyOwner, mPropertyName, _
                    CallType.Set, mListBox.SelectedItem)
            End If
        Catch exc As System.Exception
            ' An audible cue accompanies the logged exception so the user knows the selection
            ' was not accepted.
            Beep()
            EventChannels.Publish(New ChannelEvent(Me, "Log", "Exception", exc))
        End Try
        mInEvent = False
    End Sub

    Private Sub SelectedIndexChangedHandler(ByVal sender As Object, _
            ByVal e As System.EventArgs)
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub

        ' Only user-driven changes reach here, because programmatic changes made under the
        ' mInEvent guard are filtered out above.
        ControlToProperty()

    End Sub

    ''' <summary>
    ''' Rebuilds Items from mLoadProperty, extra items first. Example: ExtraItems {"(none)"} and
    ''' a loaded array {"A","B"} give "(none)", "A", "B". If the loaded value is not an Object
    ''' array, the existing items are left untouched.
    ''' </summary>
    Private Sub LoadListBox()

        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub

        ' Clearing and adding items raises SelectedIndexChanged; the guard stops those events
        ' from writing a transient selection back to the owner.
        mInEvent = True

        Try

            Dim objProperty As Object

            objProperty = BinderHelper.GetPropertyValue(mPropertyOwner, mLoadProperty)

            If TypeOf objProperty Is Object() Then

                mListBox.Items.Clear()

                If Not mExtraItems Is Nothing Then
                    Dim ei As ExtraItem
                    For Each ei In mExtraItems
                        mListBox.Items.Add(ei.Text)
                    Next
                End If

                Dim str As String
                ' Each element is converted to String by the For Each variable, so loaded
                ' arrays are expected to hold strings.
                For Each str In CType(objProperty, Object())
                    mListBox.Items.Add(str)
                Next
            End If

        Finally
            mInEvent = False
        End Try

    End Sub

    Protected Friend Overrides Sub SelectControl()
        mListBox.Select()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then
            Try
                If disposing Then

                End If

                ' Unhooked on every Dispose path, whether or not disposing is True, so the
                ' ListBox no longer holds a reference back to this connector.
                RemoveHandler mListBox.SelectedIndexChanged, _
                    AddressOf SelectedIndexChangedHandler
                Me.disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If

    End Sub
    Private disposed As Boolean = False

End Class

''' <summary>
''' Binds a TextBox's Text to an owner property with optional format string, format delegate and
''' parse delegate. Text goes to the property either on every keystroke or only when focus
''' leaves. On leaving, the text is always redrawn from the property, so the box shows the
''' property's normalized form.
''' </summary>
Public Class TextBoxConnector
    Inherits ConnectorBase

    Private mTextBox As TextBox
    ''' <summary>
    ''' A VB Format pattern; when it is non-empty it takes precedence over mFormatDelgate for
    ''' display.
    ''' </summary>
    Private mFormat As String = ""
    ''' <summary>
    ''' Chooses the trigger for writing text to the property: Leave when True, TextChanged when
    ''' False. Dispose must unhook the same event, so this value must not change after
    ''' construction.
    ''' </summary>
    Private mActiveOnlyOnLeave As Boolean = False
    Private mParseDelegate As ConvertEventHandler = Nothing
    Private mFormatDelgate As ConvertEventHandler = Nothing
    ''' <summary>
    ''' The owner property's declared type, handed to the parse delegate as the desired type in
    ''' ConvertEventArgs.
    ''' </summary>
    Private mParseType As Type = Nothing
    Private mReadOnly As Boolean = False
    '... public interface

    Public Sub New(ByVal PropertyOwner As Object, _
            ByVal PropertyName As String, _
            ByVal Control As TextBox, _
            Optional ByVal FormatString As String = "", _
            Optional ByVal ActiveOnlyOnLeave As Boolean = False)

        MyBase.New(PropertyOwner, PropertyName, Control)

        mTextBox = Control
        mFormat = FormatString

        ' find parsing type for ControlToProperty
        Dim p As Reflection.PropertyInfo
        p = mPropertyOwner.GetType.GetProperty(PropertyName, _
                Reflection.BindingFlags.IgnoreCase Or _
                Reflection.BindingFlags.Public Or _
                Reflection.BindingFlags.Instance Or _
                Reflection.BindingFlags.GetField Or _
                Reflection.BindingFlags.GetProperty)
        If p Is Nothing Then Throw New Exception("Property not found.")
        mParseType = p.PropertyType
        If p.GetSetMethod(False) Is Nothing Then
            mReadOnly = True
        End If

        mActiveOnlyOnLeave = ActiveOnlyOnLeave

        If mActiveOnlyOnLeave Then
            ' When both handlers are on Leave, they run in subscription order:
            ' TextChangeHandler writes the text to the property first, then LeaveHandler
            ' redisplays the stored value.
            AddHandler mTextBox.Leave, AddressOf TextChangeHandler
        Else
            AddHandler mTextBox.TextChanged, AddressOf TextChangeHandler
        End If

        AddHandler mTextBox.Leave, AddressOf LeaveHandler
        AddHandler mTextBox.Enter, AddressOf EnterHandler

        PropertyToControl()

    End Sub
    ''' <summary>
    ''' Same as the first constructor but with a parse delegate. Here ActiveOnlyOnLeave defaults
    ''' to True, so parsing waits until the user leaves the box instead of running on partial
    ''' input.
    ''' </summary>
    Public Sub New(ByVal PropertyOwner As Object, _
            ByVal PropertyName As String, _
            ByVal Control As TextBox, _
            ByVal Parse As ConvertEventHandler, _
            Optional ByVal FormatString As String = "", _
            Optional ByVal ActiveOnlyOnLeave As Boolean = True)

        MyBase.New(PropertyOwner, PropertyName, Control)

        mTextBox = Control
        mFormat = FormatString
        mParseDelegate = Parse

        ' find parsing type for ControlToProperty
        Dim p As Reflection.PropertyInfo
        p = mPropertyOwner.GetType.GetProperty(PropertyName, _
                Reflection.BindingFlags.IgnoreCase Or _
                Reflection.BindingFlags.Public Or _
                Reflection.BindingFlags.Instance Or _
                Reflection.BindingFlags.GetField Or _
                Reflection.BindingFlags.GetProperty)
        If p Is Nothing Then Throw New Exception("Property not found.")
        mParseType = p.PropertyType
        If p.GetSetMethod(False) Is Nothing Then
            mReadOnly = True
        End If

        mActiveOnlyOnLeave = ActiveOnlyOnLeave

        If mActiveOnlyOnLeave Then
            AddHandler mTextBox.Leave, AddressOf TextChangeHandler
        Else
            AddHandler mTextBox.TextChanged, AddressOf TextChangeHandler
        End If

        AddHandler mTextBox.Leave, AddressOf LeaveHandler
        AddHandler mTextBox.Enter, AddressOf EnterHandler

        PropertyToControl()

    End Sub
    ''' <summary>
    ''' Format-delegate variant; mFormat stays "", so the format delegate is always used for
    ''' display.
    ''' </summary>
    Public Sub New(ByVal PropertyOwner As Object, _
            ByVal PropertyName As String, _
            ByVal Control As TextBox, _
            ByVal ParseHandler As ConvertEventHandler, _
            ByVal FormatHandler As ConvertEventHandler, _
            Optional ByVal ActiveOnlyOnLeave As Boolean = True)

        MyBase.New(PropertyOwner, PropertyName, Control)

        mTextBox = Control
        mParseDelegate = ParseHandler
        mFormatDelgate = FormatHandler

        ' find parsing type for ControlToProperty
        Dim p As Reflection.PropertyInfo
        p = mPropertyOwner.GetType.GetProperty(PropertyName, _
                Reflection.BindingFlags.IgnoreCase Or _
                Reflection.BindingFlags.Public Or _
                Reflection.BindingFlags.Instance Or _
                Reflection.BindingFlags.GetField Or _
                Reflection.BindingFlags.GetProperty)
        If p Is Nothing Then Throw New Exception("Property not found.")
        mParseType = p.PropertyType
        If p.GetSetMethod(False) Is Nothing Then
            mReadOnly = True
        End If

        mActiveOnlyOnLeave = ActiveOnlyOnLeave

        If mActiveOnlyOnLeave Then
            AddHandler mTextBox.Leave, AddressOf TextChangeHandler
        Else
            AddHandler mTextBox.TextChanged, AddressOf TextChangeHandler
        End If

        AddHandler mTextBox.Leave, AddressOf LeaveHandler
        AddHandler mTextBox.Enter, AddressOf EnterHandler

        PropertyToControl()

    End Sub

    Protected Friend Overrides Sub PropertyToControl()
        If mInEvent Then Exit Sub
        mInEvent = True
        ' Display precedence: a format string wins, then a format delegate, then plain
        ' ToString. Example: value 1234.5 with mFormat "#,##0.00" shows "1,234.50" in an en-US
        ' culture.
        If mFormat = "" Then
            If mFormatDelgate Is Nothing Then
                mTextBox.Text = Convert.ToString(CallByName(mPropertyOwner, mPropertyName, CallType.Get))
            Else
                ' The delegate gets the raw property value and String as the target type, and
                ' must leave a non-Nothing value in args.Value.
                Dim args As New ConvertEventArgs( _
                    CallByName(mPropertyOwner, mPropertyName, CallType.Get), _
                    GetType(String))
                mFormatDelgate.Invoke(Me, args)
                mTextBox.Text = args.Value.ToString
            End If
        Else
            mTextBox.Text = Format( _
                CallByName(mPropertyOwner, mPropertyName, CallType.Get), _
                mFormat)
        End If
        mInEvent = False
    End Sub
    Protected Friend Overrides Sub EventToControl(ByVal Evt As ObserverEvent)
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        mInEvent = True
        If mFormat = "" Then
            If mFormatDelgate Is Nothing Then
                ' The event payload is displayed directly rather than re-reading the owner
                ' property.
                mTextBox.Text = Convert.ToString(Evt.Value)
            Else
                Dim args As New ConvertEventArgs( _
                    Evt.Value, GetType(String))
                mFormatDelgate.Invoke(Me, args)
                mTextBox.Text = args.Value.ToString
            End If
        Else
            mTextBox.Text = Format( _
                Evt.Value, mFormat)
        End If
        mInEvent = False
    End Sub
    Protected Friend Overrides Sub ControlToProperty()
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        If mReadOnly Then Exit Sub
        mInEvent = True
        ' Defaults to the raw text when there is no parse delegate; the late-bound setter then
        ' converts the string to the property type.
        Dim str As String = mTextBox.Text

        Try
            If mParseDelegate IsNot Nothing Then
                Dim args As New ConvertEventArgs(mTextBox.Text, mParseType)
                mParseDelegate.Invoke(Me, args)
                ' The parsed value is turned back into a string before the set. Example: a
                ' parse delegate returning Decimal 12.5 sends "12.5" to the setter.
                str = args.Value.ToString
            End If
            CallByName(mPropertyOwner, mPropertyName, _
                CallType.Set, str)
        Catch exc As System.Exception
            Beep()
            ' On a rejected value the text is restored from the property and the caret is
            ' moved one position back, just before where the rejected keystroke would have
            ' been. Example: caret at 5 after typing a bad character becomes 4 in the restored
            ' text.
            Dim pos As Integer = mTextBox.SelectionStart
            If mFormat = "" Then
                mTextBox.Text = CallByName(mPropertyOwner, mPropertyName, CallType.Get).ToString
            Else
                mTextBox.Text = Format( _
                    CallByName(mPropertyOwner, mPropertyName, CallType.Get), _
                    mFormat)
            End If
            If pos > 0 Then
                mTextBox.SelectionStart = pos - 1
            End If
            EventChannels.Publish(New ChannelEvent(Me, "Log", "Exception", exc))
        End Try
        mInEvent = False
    End Sub
    ''' <summary>
    ''' Shared by the TextChanged and Leave subscriptions chosen in the constructor.
    ''' </summary>
    Private Sub TextChangeHandler(ByVal sender As Object, _
            ByVal e As System.EventArgs)
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        ControlToProperty()
    End Sub
    ''' <summary>
    ''' Redisplays the stored value after editing, using the same precedence as
    ''' PropertyToControl. The format delegate here receives the already-stringified value
    ''' rather than the raw property value. No guard is set, so in keystroke mode the Text
    ''' assignment raises TextChanged and the displayed text flows back through
    ''' ControlToProperty.
    ''' </summary>
    Private Sub LeaveHandler(ByVal sender As Object, _
            ByVal e As System.EventArgs)
        If mPropertyOwner Is Nothing Then Exit Sub
        Dim str As String = _
            Convert.ToString(CallByName(mPropertyOwner, mPropertyName, CallType.Get))
        If mFormat = "" Then
            If mFormatDelgate Is Nothing Then
                mTextBox.Text = str
            Else
                Dim args As New ConvertEventArgs(str, GetType(String))
                mFormatDelgate.Invoke(Me, args)
                mTextBox.Text = args.Value.ToString
            End If
        Else
            mTextBox.Text = Format( _
                CallByName(mPropertyOwner, mPropertyName, CallType.Get), _
                mFormat)
        End If
    End Sub
    Private Sub EnterHandler(ByVal sender As Object, _
             ByVal e As System.EventArgs)
        mTextBox.SelectionStart = 0
        mTextBox.SelectionLength = Len(mTextBox.Text)
    End Sub
    Protected Friend Overrides Sub SelectControl()
        mTextBox.Select()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then
            Try
                If disposing Then

                End If
                ' Mirrors the constructor's choice of event, so the handler actually added is
                ' the one removed.
                If Me.mActiveOnlyOnLeave Then
                    RemoveHandler mTextBox.Leave, AddressOf TextChangeHandler
                Else
                    RemoveHandler mTextBox.TextChanged, AddressOf TextChangeHandler
                End If
                RemoveHandler mTextBox.Leave, AddressOf LeaveHandler
                RemoveHandler mTextBox.Enter, AddressOf EnterHandler
                Me.disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If

    End Sub
    Private disposed As Boolean = False

End Class

''' <summary>
''' Binds a DateTimePicker to an owner property whose empty state is shown by an unchecked box
''' and a blank display. Values are exchanged as strings: the property receives the picker's
''' Text, or "" when unchecked.
''' </summary>
Public Class DateTimePickerConnector
    Inherits ConnectorBase

    Private mDateTimePicker As DateTimePicker
    ''' <summary>
    ''' The display format chosen at construction, kept so it can be restored whenever a real
    ''' date is shown again after the blank custom format has been applied.
    ''' </summary>
    Private mDateTimePickerFormat As DateTimePickerFormat
    Private mCustomFormat As String = ""

    '... public interface

    Public Sub New(ByVal PropertyOwner As Object, _
            ByVal PropertyName As String, _
            ByVal Control As DateTimePicker)

        MyBase.New(PropertyOwner, PropertyName, Control)

        mDateTimePicker = Control
        AddHandler mDateTimePicker.ValueChanged, _
            AddressOf ValueChangedHandler
        ' The checkbox is the only way for the user to express "no date", so it is forced on.
        If Not mDateTimePicker.ShowCheckBox Then
            mDateTimePicker.ShowCheckBox = True
        End If
        ' A time-only format is replaced by Short date.
        If mDateTimePicker.Format = DateTimePickerFormat.Time Then
            mDateTimePicker.Format = DateTimePickerFormat.Short
        End If
        mDateTimePickerFormat = mDateTimePicker.Format
        mCustomFormat = mDateTimePicker.CustomFormat

        PropertyToControl()

    End Sub

    Protected Friend Overrides Sub PropertyToControl()
        If mInEvent Then Exit Sub
        mInEvent = True
        Dim str As String = Convert.ToString(CallByName(mPropertyOwner, mPropertyName, CallType.Get))
        ' An empty string from the property means no date: the box is unchecked and a
        ' single-space custom format makes the picker appear blank. Any other string must
        ' parse with CDate, or the conversion throws.
        If str = "" Then
            mDateTimePicker.Checked = False
            mDateTimePicker.Format = DateTimePickerFormat.Custom
            mDateTimePicker.CustomFormat = " "
        Else
            mDateTimePicker.Checked = True
            mDateTimePicker.Format = mDateTimePickerFormat
            mDateTimePicker.CustomFormat = mCustomFormat
            mDateTimePicker.Value = CDate(str)
        End If
        mInEvent = False
    End Sub
    Protected Friend Overrides Sub EventToControl(ByVal Evt As ObserverEvent)
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        mInEvent = True
        Dim dat As Date = CType(Evt.Value, Date)
        ' For events, Date.MinValue plays the role of the empty value.
        If dat = Date.MinValue Then
            mDateTimePicker.Checked = False
            mDateTimePicker.Format = DateTimePickerFormat.Custom
            mDateTimePicker.CustomFormat = " "
        Else
            mDateTimePicker.Checked = True
            mDateTimePicker.Format = mDateTimePickerFormat
            mDateTimePicker.CustomFormat = mCustomFormat
            mDateTimePicker.Value = dat
        End If
        mInEvent = False
    End Sub


    Protected Friend Overrides Sub ControlToProperty()
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        mInEvent = True
        Try
            ' Reads Checked to decide between writing the displayed text or "". The picker's
            ' format is switched under the guard so the resulting change events do not
            ' recurse.
            If mDateTimePicker.Checked Then
                ' update property with control value
                mDateTimePicker.Format = mDateTimePickerFormat
                mDateTimePicker.CustomFormat = mCustomFormat
                ' The formatted Text is sent, not Value, so the property receives a string in
                ' the restored display format; for Short format the time part is not included.
                CallByName(mPropertyOwner, mPropertyName, _
                    CallType.Set, mDateTimePicker.Text)
            Else
                mDateTimePicker.Format = DateTimePickerFormat.Custom
                mDateTimePicker.CustomFormat = " "
                CallByName(mPropertyOwner, mPropertyName, _
                    CallType.Set, "")
            End If
        Catch exc As System.Exception
            Beep()
            EventChannels.Publish(New ChannelEvent(Me, "Log", "Exception", exc))
        End Try
        mInEvent = False
    End Sub

    '... private members 
    Private Sub ValueChangedHandler(ByVal sender As Object, _
            ByVal e As System.EventArgs)
        If Not mEnabled Then Exit Sub
        If mInEvent Then Exit Sub
        ControlToProperty()
    End Sub

    ''' <summary>
    ''' Gives focus to the picker.
    ''' </summary>
    Protected Friend Overrides Sub SelectControl()
        mDateTimePicker.Select()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then
            Try
                If disposing Then

                End If

                ' Unhooked on every Dispose path so the picker stops calling into a disposed
                ' connector.
                RemoveHandler mDateTimePicker.ValueChanged, _
                    AddressOf ValueChangedHandler

                Me.disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If

    End Sub
    Private disposed As Boolean = False

End Class
