Imports System.Windows.Forms

''' <summary>
''' Binds a property to a ComboBox whose items come from another property path. Optional extra
''' entries run a callback instead of setting the property.
''' </summary>
Public Class ComboBoxConnector
    Inherits ConnectorBase

    Private mComboBox As ComboBox
    ''' <summary>
    ''' Dotted path that BinderHelper.GetPropertyValue reads from the property owner to fill the
    ''' list.
    ''' </summary>
    Protected mLoadProperty As String = ""
    ''' <summary>
    ''' Name of the observer event that makes the list reload before the value is shown again.
    ''' </summary>
    Protected mReloadEvent As String = ""
    Protected mExtraItems() As ExtraItem
    Private disposed As Boolean = False

    ''' <summary>
    ''' The list is loaded before the value is shown, so the Text can match an item. A load property
    ''' that is not an Object array makes this constructor throw.
    ''' </summary>
    Sub New(ByVal PropertyOwner As Object, ByVal PropertyName As String, ByVal Control As ComboBox, ByVal LoadProperty As String, Optional ByVal ReloadEvent As String = "", Optional ByVal ExtraItems() As ExtraItem = Nothing)
        MyBase.New(PropertyOwner, PropertyName, Control)
        mComboBox = Control
        mLoadProperty = LoadProperty
        mReloadEvent = ReloadEvent
        mExtraItems = ExtraItems
        AddHandler mComboBox.SelectedIndexChanged, AddressOf SelectedIndexChangedHandler
        LoadComboBox()
        PropertyToControl()
    End Sub

    Protected Friend Overrides Sub PropertyToControl()
        If mInEvent Then
            Return
        End If
        mInEvent = True
        mComboBox.Text = Convert.ToString(CallByName(mPropertyOwner, mPropertyName, CallType.Get))
        mInEvent = False
    End Sub

    Protected Friend Overrides Sub EventToControl(ByVal Evt As Observer.ObserverEvent)
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        ' A reload event refreshes the items and then re-reads the property, since the old text
        ' may no longer be in the list.
        If Evt.Name = mReloadEvent Then
            LoadComboBox()
            mInEvent = True
            mComboBox.Text = Convert.ToString(CallByName(mPropertyOwner, mPropertyName, CallType.Get))
            mInEvent = False
        Else
            mInEvent = True
            mComboBox.Text = Evt.Value
            mInEvent = False
        End If
    End Sub

    Protected Friend Overrides Sub ControlToProperty()
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        mInEvent = True
        Try
            Dim Result As Boolean = False
            ' Extra items are checked first, and the first whose Text equals the selected item's
            ' text wins. For example, choosing an extra "<New>" calls its Callback with "<New>"
            ' and leaves the property alone.
            If mExtraItems IsNot Nothing Then
                For Each ei As ExtraItem In mExtraItems
                    If ei.Text = mComboBox.SelectedItem.ToString Then
                        Result = True
                        ei.Callback.Invoke(ei.Text)
                        Exit For
                    End If
                Next
            End If

            If Not Result Then
                ' Otherwise the selected item is written to the property. Items come from the
                ' String loop in LoadComboBox, so it is a String.
                CallByName(mPropertyOwner, mPropertyName, CallType.Set, mComboBox.SelectedItem)
            End If
        Catch e As Exception
            ' A failure, including a Nothing SelectedItem while extras exist, beeps and publishes
            ' the exception on the "Log" channel.
            Beep()
            Observer.EventChannels.Publish(New Observer.ChannelEvent(Me, "Log", "Exception", e))
        End Try
        mInEvent = False
    End Sub

    Private Sub SelectedIndexChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        ControlToProperty()
    End Sub

    Private Sub LoadComboBox()
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        ' mInEvent keeps SelectedIndexChanged from writing back while Items.Clear and the adds
        ' below change the selection.
        mInEvent = True
        Try
            Dim Options As Object = BinderHelper.GetPropertyValue(mPropertyOwner, mLoadProperty)
            ' A String() also passes this test through array covariance, but a List(Of String)
            ' does not.
            If TypeOf Options Is Object() Then
                mComboBox.Items.Clear()
                If mExtraItems IsNot Nothing Then
                    ' Extra items go at the top, so extras {"<New>"} with options {"Red","Blue"}
                    ' give the list "<New>", "Red", "Blue".
                    For Each ei As ExtraItem In mExtraItems
                        mComboBox.Items.Add(ei.Text)
                    Next
                End If
                Dim cbString As String
                For Each cbString In CType(Options, Object())
                    mComboBox.Items.Add(cbString)
                Next
            Else
                Throw New Exception("This connector requires an Object array for its load property")
            End If
        Finally
            ' Finally clears the flag even when the type check throws, so the connector still
            ' responds to later events.
            mInEvent = False
        End Try
    End Sub

    Protected Friend Overrides Sub SelectControl()
        mComboBox.Select()
    End Sub

    'Dispose
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            Try
                If disposing Then
                    'Dispose managed resources here
                End If

                RemoveHandler mComboBox.SelectedIndexChanged, AddressOf SelectedIndexChangedHandler
                disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
End Class
