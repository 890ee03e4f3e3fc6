Namespace Structures
''' <summary>
''' This is a value type, so every assignment and every List.Add stores a copy. ProductList relies
''' on that when it reuses one instance for several entries.
''' </summary>
<Serializable()> _
Public Structure ProductInfo

#Region " Fields and Properties "

    Private mListID As String
    ''' <summary>
    ''' Holds the item's ListID from the accounting system. ProductList gives its blank first entry
    ''' an empty string here.
    ''' </summary>
    Public Property ProductID() As String
        Get
            Return mListID
        End Get
        Set(ByVal Value As String)
            mListID = Value
        End Set
    End Property

    Private mFullName As String
    Public Property FullName() As String
        Get
            Return mFullName
        End Get
        Set(ByVal Value As String)
            mFullName = Value
        End Set
    End Property

    Private mDescription As String
    Public Property Description() As String
        Get
            Return mDescription
        End Get

        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property

    Private mPrice As Double
    ''' <summary>
    ''' Stays at its default of 0 when the source item carries no sales price; subtotal items always
    ''' keep 0.
    ''' </summary>
    Public Property Price() As Double
        Get
            Return mPrice
        End Get

        Set(ByVal Value As Double)
            mPrice = Value
        End Set
    End Property

    Private mProductType As ProductType
    Public Property ProductType() As ProductType
        Get
            Return mProductType
        End Get
        Set(ByVal Value As ProductType)
            mProductType = Value
        End Set
    End Property


#End Region

 End Structure
End Namespace
