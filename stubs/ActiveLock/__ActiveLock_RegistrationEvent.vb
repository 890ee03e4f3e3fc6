' Stands in for the ActiveLock licensing control's Registration event arguments
' (Axnslock17vb6.__ActiveLock_RegistrationEvent).

''' <summary>
''' Tells the Registration handler whether the key was accepted.
''' </summary>
Public Class __ActiveLock_RegistrationEvent
    Public wasSuccessful As Boolean

    Public Sub New(ByVal wasSuccessful As Boolean)
        Me.wasSuccessful = wasSuccessful
    End Sub
End Class
