Imports System.Windows.Forms

''' <summary>
''' Holds one ControlBinder per observable object and forwards each bulk operation to all of them.
''' Disposing the manager disposes every binder.
''' </summary>
Public Class BinderManager
    Implements IDisposable

    ''' <summary>
    ''' The table is keyed by the observable itself, so the same object can never get two binders.
    ''' </summary>
    Private mControlBinders As New Hashtable
    ''' <summary>
    ''' Default ErrorProvider handed to binders that are created without their own.
    ''' </summary>
    Private mErrorProvider As ErrorProvider = Nothing

    Sub New(Optional ByVal ErrProvider As ErrorProvider = Nothing)
        mErrorProvider = ErrProvider
    End Sub

    Public ReadOnly Property ErrorProvider() As ErrorProvider
        Get
            Return mErrorProvider
        End Get
    End Property

    ''' <summary>
    ''' Uses the manager's ErrorProvider with RefreshAllOnIsDirty False. A second call with the same
    ''' object throws.
    ''' </summary>
    Public Function Add(ByVal Observable As Observer.IObservable) As ControlBinder
        If mControlBinders.Contains(Observable) Then
            Throw New Exception("A control binder already exists for this object")
        End If

        Dim CB As New ControlBinder(Observable, mErrorProvider, False)
        mControlBinders.Add(Observable, CB)
        Return CB
    End Function

    ''' <summary>
    ''' Uses the ErrProvider passed in, even when it is Nothing, rather than the manager's default.
    ''' </summary>
    Public Function Add(ByVal Observable As Observer.IObservable, ByVal ErrProvider As ErrorProvider, Optional ByVal RefreshAllOnIsDirty As Boolean = False) As ControlBinder
        If mControlBinders.Contains(Observable) Then
            Throw New Exception("A control binder already exists for this object")
        End If

        Dim CB As New ControlBinder(Observable, ErrProvider, RefreshAllOnIsDirty)
        mControlBinders.Add(Observable, CB)
        Return CB
    End Function

    ''' <summary>
    ''' A Nothing ErrProvider falls back to the manager's default. A call such as Add(obj, True)
    ''' resolves to this overload, and Add(obj, provider) resolves to the previous one.
    ''' </summary>
    Public Function Add(ByVal Observable As Observer.IObservable, ByVal RefreshAllOnIsDirty As Boolean, Optional ByVal ErrProvider As ErrorProvider = Nothing) As ControlBinder
        If mControlBinders.Contains(Observable) Then
            Throw New Exception("A control binder already exists for this object")
        End If

        Dim CB As ControlBinder
        If ErrProvider IsNot Nothing Then
            CB = New ControlBinder(Observable, ErrProvider, RefreshAllOnIsDirty)
        Else
            CB = New ControlBinder(Observable, mErrorProvider, RefreshAllOnIsDirty)
        End If

        mControlBinders.Add(Observable, CB)
        Return CB
    End Function
    ''' <summary>
    ''' Stops at the first binder whose FocusInvalid returns True, so at most one binder takes
    ''' focus. Hashtable order does not follow the order in which binders were added.
    ''' </summary>
    Public Sub FocusInvalid()
        For Each cb As ControlBinder In mControlBinders.Values
            If cb.FocusInvalid Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' This method and the two that follow forward to every binder in hash order. An exception from
    ''' one binder stops the loop before the remaining binders are reached.
    ''' </summary>
    Public Sub DisplayErrors()
        For Each cb As ControlBinder In mControlBinders.Values
            cb.DisplayErrors()
        Next
    End Sub

    Public Sub RefreshControls()
        For Each cb As ControlBinder In mControlBinders.Values
            cb.RefreshControls()
        Next
    End Sub

    Public Sub RefreshProperties()
        For Each cb As ControlBinder In mControlBinders.Values
            cb.RefreshProperties()
        Next
    End Sub

    'Dispose
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposed As Boolean = False
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            If disposing Then
                ' Each binder is disposed before the table is cleared, so every binder the manager
                ' created is released.
                If mControlBinders IsNot Nothing Then
                    For Each cb As ControlBinder In mControlBinders.Values
                        cb.Dispose()
                    Next
                End If
            End If

            If mControlBinders IsNot Nothing Then
                mControlBinders.Clear()
            End If
        End If

        ' Later calls find disposed set to True and do nothing.
        disposed = True
    End Sub

End Class
