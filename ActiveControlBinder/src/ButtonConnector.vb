Imports System.Windows.Forms

''' <summary>
''' Binds a Boolean property to a Button's Enabled state in one direction only: the button never
''' writes back to the property.
''' </summary>
Public Class ButtonConnector
    Inherits ConnectorBase

    Private mButton As Button
    Private disposed As Boolean = False

    Sub New(ByVal PropertyOwner As Object, ByVal PropertyName As String, ByVal Control As Button)
        MyBase.New(PropertyOwner, PropertyName, Control)
        mButton = Control
        PropertyToControl()
    End Sub

    Protected Friend Overrides Sub PropertyToControl()
        If mInEvent Then
            Return
        End If
        mInEvent = True
        ' The late-bound value is converted to Boolean at run time, so the property must yield
        ' something convertible, such as True or "False".
        mButton.Enabled = CallByName(mPropertyOwner, mPropertyName, CallType.Get)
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
        ' Uses the value carried by the event instead of re-reading the property.
        mButton.Enabled = Evt.Value
        mInEvent = False
    End Sub

    ''' <summary>
    ''' Left empty because a button holds no value to copy back. SelectControl likewise leaves focus
    ''' where it is.
    ''' </summary>
    Protected Friend Overrides Sub ControlToProperty()
        'Functionality not available on this type of control
    End Sub

    Protected Friend Overrides Sub SelectControl()
        'Functionality not available on this type of control
    End Sub

    'Dispose
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            Try
                If disposing Then
                    'Dispose managed resources here
                End If
                disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
End Class
