''' <summary>
''' Pairs a display text with an ExtraItemHandler callback; both are fixed at construction and
''' only readable afterwards. Arrays of these are passed to the combo box and list box Add
''' overloads.
''' </summary>
Public Class ExtraItem
    Private mText As String
    Private mCallback As ExtraItemHandler

    Public Sub New(ByVal ExtraItemText As String, _
                   ByVal ExtraItemCallback As ExtraItemHandler)
        mText = ExtraItemText
        mCallback = ExtraItemCallback
    End Sub

    Public ReadOnly Property Text() As String
        Get
            Return mText
        End Get
    End Property

    Public ReadOnly Property Callback() As ExtraItemHandler
        Get
            Return mCallback
        End Get
    End Property
End Class
