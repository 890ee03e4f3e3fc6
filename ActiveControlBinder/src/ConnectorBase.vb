''' <summary>
''' Holds the state and lifecycle shared by all connectors, each of which links one named property
''' of an owner object to one control. Subclasses supply the four transfer methods and pass
''' themselves as the publisher when they log exceptions.
''' </summary>
Public MustInherit Class ConnectorBase
    Implements IDisposable
    Implements Observer.IPublisher

    ''' <summary>
    ''' When False, the event, click and load paths return at once. PropertyToControl does not check
    ''' it.
    ''' </summary>
    Protected mEnabled As Boolean = True
    Protected mPropertyOwner As Object = Nothing       ' Reference to the property owner object.
    Protected mPropertyName As String                  ' Name of the property to link
    Protected mControl As Object                       ' Control to link the property to.
    ''' <summary>
    ''' Set while a connector pushes data in either direction, so the change it causes in the
    ''' control or the owner does not loop back. Subclasses reset it when they finish.
    ''' </summary>
    Protected mInEvent As Boolean = False              ' Don't update in event

    ' Inheritor must implement :
    '   EventToControl - to convert receipt of event to control display
    '   PropertyToControl - to convert link object property to control display
    '   ControlToProperty - to convert changed control data to link property
    '   SelectControl - to give focus to the control.

    Protected Friend MustOverride Sub EventToControl(ByVal Evt As Observer.ObserverEvent)
    Protected Friend MustOverride Sub PropertyToControl()
    Protected Friend MustOverride Sub ControlToProperty()
    Protected Friend MustOverride Sub SelectControl()

    ''' <summary>
    ''' Friend, so only this assembly can create connectors. The property is not checked here, and
    ''' CheckBoxConnector does its own check.
    ''' </summary>
    Friend Sub New(ByVal PropertyOwner As Object, ByVal PropertyName As String, ByVal Control As Object)
        MyBase.New()

        mPropertyOwner = PropertyOwner
        mPropertyName = PropertyName
        mControl = Control
    End Sub

    ' Properties
    Friend Property Enabled() As Boolean
        Get
            Return mEnabled
        End Get
        Set(ByVal Value As Boolean)
            mEnabled = Value
        End Set
    End Property
    Friend ReadOnly Property PropertyOwner() As Object
        Get
            Return mPropertyOwner
        End Get
    End Property
    Friend ReadOnly Property PropertyName() As String
        Get
            Return mPropertyName
        End Get
    End Property
    Friend ReadOnly Property Control() As Object
        Get
            Return mControl
        End Get
    End Property

    'Dispose
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(True) runs the subclass override first, and each override calls down to this one
        ' from a Finally block.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposed As Boolean = False
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            If disposing Then
                ' Dispose managed resources here
            End If

            ' Dropping the owner reference releases the bound object from this connector, so any
            ' later call that reads the property has no owner to read from.
            mPropertyOwner = Nothing
        End If

        disposed = True
    End Sub

End Class
