Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' Two-way binding of a Boolean property to a CheckBox. Clicks write to the property, while events
''' and refreshes write to the checkbox.
''' </summary>
Public Class CheckBoxConnector
    Inherits ConnectorBase

    Private mCheckBox As CheckBox
    Private mReadOnly As Boolean = False
    Private disposed As Boolean = False

    Sub New(ByVal PropertyOwner As Object, ByVal PropertyName As String, ByVal Control As CheckBox)
        MyBase.New(PropertyOwner, PropertyName, Control)
        mCheckBox = Control
        AddHandler mCheckBox.Click, AddressOf ClickHandler
        ' The lookup ignores case and finds only public instance properties. It fails early when
        ' the property is missing and detects a property that has no public setter.
        Dim pi As PropertyInfo = mPropertyOwner.GetType.GetProperty(PropertyName, BindingFlags.GetProperty Or BindingFlags.GetField Or BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
        If pi Is Nothing Then
            Throw New Exception("Property not found.")
        End If
        If pi.GetSetMethod(False) Is Nothing Then
            ' A read-only property is still shown in the checkbox, but ControlToProperty never
            ' tries to write it.
            mReadOnly = True
        End If
        PropertyToControl()
    End Sub

    Protected Friend Overrides Sub PropertyToControl()
        If mInEvent Then
            Return
        End If
        mInEvent = True
        mCheckBox.Checked = CallByName(mPropertyOwner, mPropertyName, CallType.Get)
        mInEvent = False
    End Sub

    Protected Friend Overrides Sub EventToControl(ByVal Evt As Observer.ObserverEvent)
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        mInEvent = True
        mCheckBox.Checked = Evt.Value
        mInEvent = False
    End Sub

    Protected Friend Overrides Sub ControlToProperty()
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        If mReadOnly Then
            Return
        End If

        ' While the set runs, mInEvent makes any PropertyToControl or EventToControl call reached
        ' through the owner's change notification return early, so the value is not echoed back
        ' into the checkbox.
        mInEvent = True
        Try
            CallByName(mPropertyOwner, mPropertyName, CallType.Set, mCheckBox.Checked)
        Catch e As Exception
            Beep()
            ' Restore last known good value
            mCheckBox.Checked = CallByName(mPropertyOwner, mPropertyName, CallType.Get)
            Observer.EventChannels.Publish(New Observer.ChannelEvent(Me, "Log", "Exception", e))
        End Try
        mInEvent = False
    End Sub

    Private Sub ClickHandler(ByVal sender As Object, ByVal e As EventArgs)
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        ' Click drives updates rather than CheckedChanged, so setting Checked from code never
        ' reaches ControlToProperty.
        ControlToProperty()
    End Sub

    Protected Friend Overrides Sub SelectControl()
        mCheckBox.Select()
    End Sub

    'Dispose
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            Try
                If disposing Then
                    'Dispose managed resources here
                End If

                ' Detaching the handler stops later clicks from reaching a connector whose owner
                ' reference is about to be cleared.
                RemoveHandler mCheckBox.Click, AddressOf ClickHandler
                disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
End Class
