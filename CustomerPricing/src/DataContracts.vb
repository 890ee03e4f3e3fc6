Option Explicit On 

Imports QBFC4Lib

<Serializable()> Public Class CustomerProduct
    Inherits CSLA.ActiveBusinessBase

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Holds the database identity; it stays -1 until Fetch reads a stored row or Update reads
    ''' back the identity after an insert, so -1 marks a row that has never been saved.
    ''' </summary>
    Private mID As Integer = -1

    Public ReadOnly Property ID() As Integer
        Get
            Return mID
        End Get
    End Property

    Private mProductID As String = ""
    Public Property ProductID() As String
        Get
            Return mProductID
        End Get
        Set(ByVal value As String)
            ' Assigning the same ProductID again does nothing, so the price is not reset.
            If (mProductID <> value) Then
                mProductID = value
                ' The change is raised before the default price is filled in, and that price
                ' is written straight to mPrice, so no separate Price change is raised for it.
                PropertyChange("ProductID", value)
                ' Picking a product replaces any price already entered with the product's list
                ' price from LookupLists.ProductList.
                mPrice = LookupLists.ProductList.Item(value).Price
            End If
        End Set
    End Property

    Private mPrice As Double = 0
    Public Property Price() As Double
        Get
            Return mPrice
        End Get
        Set(ByVal value As Double)
            If (mPrice <> value) Then
                mPrice = value
                PropertyChange("Price", value)
            End If
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            ' The description is not stored; it is looked up again from the product list on
            ' every read, using the current mProductID.
            Return LookupLists.ProductList.Item(mProductID).Description
        End Get
    End Property

    ''' <summary>
    ''' Friend so the owning code can read or replace it directly; when empty, the text check in
    ''' Update leaves the column out of the UPDATE.
    ''' </summary>
    Friend mLastPurchased As CSLA.SmartDate = New CSLA.SmartDate
    Public ReadOnly Property LastPurchased() As Date
        Get
            ' Converts the SmartDate's database form back to a Date.
            Return CDate(mLastPurchased.DBValue)
        End Get
    End Property

    ''' <summary>
    ''' LastPurchased is read-only to callers, so this Friend method is the only way shown here
    ''' to change the date after loading.
    ''' </summary>
    Friend Sub SetLastPurchased(ByVal LastPurchasedDate As Date)
        mLastPurchased.Date = LastPurchasedDate
        ' Make sure CSLA calls it's eventhandlers 
        PropertyChange("LastPurchased", LastPurchasedDate)
    End Sub

    Public Overloads Overrides Function ToString() As String
        ' A new product has no database ID yet, so it is shown by its ProductID; a saved one
        ' is shown only by its numeric ID.
        If Me.IsNew Then
            Return "New - Customer Product " & mProductID
        Else
            Return CStr(mID)
        End If
    End Function

    Public Overloads Shared Function Equals(ByVal objA As Object, ByVal objB As Object) As Boolean
        ' Both arguments must be CustomerProduct instances; anything else, including Nothing,
        ' gives False.
        Return TypeOf objA Is CustomerProduct AndAlso TypeOf objB Is CustomerProduct _
            AndAlso CType(objA, CustomerProduct).Equals(CType(objB, CustomerProduct))
    End Function

    Public Overloads Overrides Function Equals(ByVal CustomerProduct As Object) As Boolean
        Return (TypeOf CustomerProduct Is CustomerProduct AndAlso Me.Equals(DirectCast(CustomerProduct, CustomerProduct)))
    End Function

    Public Overloads Function Equals(ByVal CustomerProduct As CustomerProduct) As Boolean
        ' Equality uses ProductID only, so two entries for the same product with different
        ' prices or IDs count as equal.
        Return mProductID = CustomerProduct.ProductID
    End Function

    Public Overloads Overrides Function GetHashCode() As Integer
        ' Hashes the same field that Equals compares, so equal products always hash alike.
        Return mProductID.GetHashCode()
    End Function

#End Region

#Region " Shared Factory Methods "

    Friend Shared Function NewCustomerProduct() As CustomerProduct
        Return New CustomerProduct()
    End Function

    Friend Shared Function GetCustomerProduct(ByVal dr As IDataReader) As CustomerProduct
        Dim Product As New CustomerProduct()
        ' The reader is cast to SafeDataReader, so callers must pass one or the cast throws.
        Product.Fetch(CType(dr, CSLA.Data.SafeDataReader))
        Return Product
    End Function

    <Serializable()> _
    Private Class Criteria
    End Class

    Private Sub New()

        ' Marks this as a child object, so it is saved through its parent's Update, not on its
        ' own.
        MarkAsChild()

    End Sub

    Private Sub Fetch(ByVal dr As CSLA.Data.SafeDataReader)

        ' Columns are read by position: 0 ProductID, 1 Price, 2 ID, 3 LastPurchased. The query
        ' feeding this reader must keep that order.
        mProductID = CStr(dr(0))
        mPrice = CDbl(dr(1))
        mID = CInt(dr(2))
        mLastPurchased = dr.GetSmartDate(3)

        ' Marks the object as loaded from the database, so a later Update issues an UPDATE
        ' rather than an insert.
        MarkOld()

    End Sub

    Friend Sub Update(ByVal Customer As Customer)
        ' Clean objects are skipped without opening a connection.
        If Not Me.IsDirty Then Exit Sub

        Dim connString As String = DataUtil.GetDataConnectionString()
        Dim cn As New OleDb.OleDbConnection(connString)

        Try
            cn.Open()

            Try
                Dim cm As OleDb.OleDbCommand = New OleDb.OleDbCommand
                cm.Connection = cn

                If Me.IsDeleted Then
                    ' An item that is both deleted and new never reached the database, so
                    ' nothing is sent for it.
                    If Not Me.IsNew Then
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = "deleteCustomerProduct"
                        cm.Parameters.Add("ID", mID)
                        cm.ExecuteNonQuery()
                        ' After the row is gone the object counts as new again, so a repeat
                        ' Update will not try to delete it twice.
                        MarkNew()
                    End If
                Else
                    If Me.IsNew Then
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = "AddCustomerProduct"
                        ' CustomerID comes from the parent passed in, since this object does
                        ' not store which customer owns it.
                        cm.Parameters.Add("CustomerID", Customer.ID)
                        cm.Parameters.Add("ProductID", mProductID)
                        cm.Parameters.Add("Price", mPrice)
                        cm.Parameters.Add("LastPurchased", mLastPurchased.DBValue)
                    Else
                        cm.CommandType = CommandType.Text
                        ' OLE DB binds ? placeholders by position, not by name, so each
                        ' Parameters.Add must follow its placeholder in the text. With a date
                        ' the order is Price, ProductID, LastPurchased, ID; without one it is
                        ' Price, ProductID, ID.
                        cm.CommandText = "UPDATE CustomerProducts "
                        cm.CommandText &= "SET CustomerProducts.Price = ? "
                        cm.Parameters.Add("Price", mPrice)
                        cm.CommandText &= ", CustomerProducts.ProductID = ? "
                        cm.Parameters.Add("ProductID", mProductID)
                        ' An empty date leaves LastPurchased out of the SET list, so the
                        ' stored value is kept rather than overwritten.
                        If mLastPurchased.Text <> "" Then
                            cm.CommandText &= ", CustomerProducts.LastPurchased = ? "
                            cm.Parameters.Add("LastPurchased", mLastPurchased.DBValue)
                        End If
                        cm.CommandText &= "WHERE CustomerProducts.ID = ? "
                        cm.Parameters.Add("ID", mID)
                    End If

                    cm.ExecuteNonQuery()

                    ' This is still the state from before the save, because MarkOld is only
                    ' called below.
                    If Me.IsNew Then
                        ' get this child's identity value

                        Dim cmdIdentity As New OleDb.OleDbCommand
                        With cmdIdentity
                            ' @@Identity is tracked per connection, so it must run on the same
                            ' open connection as the insert.
                            .CommandText = "SELECT @@Identity"
                            .Connection = cn

                            mID = CInt(.ExecuteScalar)
                        End With
                    End If

                    ' Only reached after the statement succeeds; a failure leaves the object
                    ' new or dirty, so it can be saved again.
                    MarkOld()
                End If
            Catch ex As Exception

                Throw ex

            End Try

        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on failure, so the connection is closed even when a command
            ' throws.
            cn.Close()
        End Try

    End Sub

#End Region

End Class

Namespace Structures

    ''' <summary>
    ''' A value type, so every copy handed out by CustomerList is independent and changing it does
    ''' not touch the list.
    ''' </summary>
    <Serializable()> _
    Public Structure CustomerInfo
        ''' <summary>
        ''' Holds the accounting package's ListID for the customer, exposed as ID.
        ''' </summary>
        Private mListID As String
        Public Property ID() As String
            Get
                Return Me.mListID
            End Get
            Set(ByVal Value As String)
                mListID = Value
            End Set
        End Property

        Private mFullName As String
        Public Property FullName() As String
            Get
                Return Me.mFullName
            End Get
            Set(ByVal Value As String)
                mFullName = Value
            End Set
        End Property

        Private mPrice As Double

    End Structure

End Namespace

Public Class CustomerList : Inherits CSLA.ActiveReadOnlyCollectionBase

#Region " Business Properties and Methods "

    Private mFiltered As Boolean = False

    Public ReadOnly Property Filtered() As Boolean
        Get
            Return mFiltered
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) _
      As CustomerPricing.Structures.CustomerInfo
        Get
            ' Unboxes a copy of the stored structure.
            Return DirectCast(MyBase.List(Index), CustomerPricing.Structures.CustomerInfo)
        End Get
    End Property

    Public Shadows Function Contains(ByVal item As CustomerPricing.Structures.CustomerInfo) As Boolean
        ' ValueType equality compares every field, so a match needs the same ID and FullName
        ' (and the unexposed mPrice).
        For Each info As CustomerPricing.Structures.CustomerInfo In MyBase.List
            If info.Equals(item) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Filtered is False unless something sets mFiltered.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        If Me.Filtered Then
            Return "Customer list (filtered)"
        Else
            Return "Customer list"
        End If
    End Function

#End Region

#Region " Shared Factory Methods "

    Public Shared Function GetCustomerList() As CustomerList
        Dim Customers As New CustomerList()
        ' Fetch runs with its default CloseConnection of False, so the accounting session
        ' stays open after the list is loaded.
        Customers.Fetch()
        Return Customers
    End Function

    Private Sub New()
        ' force use of shared factory methods

        AllowSort = True
        ' The list is read-only to callers; only Fetch adds entries.
        AllowNew = False
        AllowEdit = False
        AllowRemove = False

    End Sub

    Private Sub Fetch(Optional ByVal CloseConnection As Boolean = False)
        ' Open the session qbXML Document.
        If QBUtil.SessionBegun = False Then
            ' Reuses a session that is already open instead of opening a second one.
            QBUtil.OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        End If

        ' Starts a fresh request set, so the customer query is the only request sent.
        QBUtil.BeginNewQBRequest()

        Try
            Dim request As ICustomerQuery = QBUtil.msgSetRequest.AppendCustomerQueryRq()
            ' Only active customers are asked for; inactive ones never reach the list.
            request.ORCustomerListQuery.CustomerListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            ' Only the first response in the set is read, matching the single query appended
            ' above.
            Dim resp As IResponse = QBUtil.GetQBResponse(0)

            If (resp IsNot Nothing) Then

                Dim type As  _
                    ENResponseType = CType(resp.Type.GetValue, ENResponseType)
                Dim obj As  _
                    ENObjectType = CType(resp.Detail.Type.GetValue, _
                    ENObjectType)

                ' Any other response or detail type leaves the list empty rather than raising
                ' an error.
                If ((type = ENResponseType.rtCustomerQueryRs) _
                            And (obj = ENObjectType.otCustomerRetList)) Then
                    Dim lst As ICustomerRetList = _
                     (DirectCast(resp.Detail, ICustomerRetList))
                    ' The count is narrowed to Short, which the loop counter also uses.
                    Dim len As Short = CType(lst.Count, Short)


                    Dim I As Short
                    For I = 0 To len - 1
                        ' get the return object
                        Dim ret As ICustomerRet = lst.GetAt(I)
                        Dim CustomerInfo As CustomerPricing.Structures.CustomerInfo
                        ' Entries with no FullName or ListID are skipped, so every
                        ' CustomerInfo added has both filled.
                        If ((Not ret Is Nothing) And _
                           (Not ret.FullName Is Nothing) And _
                           (Not ret.ListID Is Nothing)) Then
                            CustomerInfo.ID = ret.ListID.GetValue
                            CustomerInfo.FullName = ret.FullName.GetValue
                            ' The read-only base rejects changes while Locked, so the lock is
                            ' lifted only for the single Add and then set again.
                            Me.Locked = False
                            MyBase.List.Add(CustomerInfo)
                            Me.Locked = True
                        End If
                    Next I
                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The session is ended only when the caller asked for it and one is actually open.
            If CloseConnection = True AndAlso QBUtil.SessionBegun = True Then
                QBUtil.EndSessionCloseConnection()
            End If
        End Try

    End Sub

#End Region

End Class

''' <summary>
''' Editable child collection of Address objects; it is saved through Update by the owning
''' Customer.
''' </summary>
<Serializable()> _
Public Class CustomerAddresses : Inherits CSLA.ActiveBusinessCollectionBase

#Region " Business Properties and Methods "

    ' track the parent Customer object (do not make this a shared variable)
    Private mParent As Customer = Nothing

    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) _
      As Address
        Get
            ' Returns the Address at the given position in the live list, not counting removed
            ' items.
            Return DirectCast(MyBase.List(Index), Address)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal ID As String) _
        As Address
        Get
            For Each existing As Address In MyBase.List()
                ' The string key is converted with CDbl and compared numerically, so "12" and
                ' "12.0" both match ID 12, and a non-numeric key throws.
                If existing.ID = CDbl(ID) Then
                    Return existing
                End If
            Next
            ' Nothing is returned when no live address has that ID.
            Return Nothing
        End Get
    End Property

    Protected Overrides Function OnAddNew() As Object
        ' New rows added through data binding come from Address.NewAddress and go straight
        ' into the live list.
        Dim item As Address = Address.NewAddress(False)
        MyBase.List.Add(item)
        Return item
    End Function

    Public Overloads Sub Remove(ByVal Address As Address)
        MyBase.List.Remove(Address)
    End Sub

    Public Overloads Sub Remove(ByVal ID As String)
        For Each existing As Address In MyBase.List
            If existing.ID = CDbl(ID) Then
                ' Exit Sub follows at once because removing during a For Each would break the
                ' enumeration; only the first match is removed.
                Remove(existing)
                Exit Sub
            End If
        Next
    End Sub

    Public Overloads Function Contains(ByVal Address As Address) As Boolean
        For Each existing As Address In MyBase.List
            ' Uses Address.Equals, so what counts as a match depends on that class, not on
            ' object identity.
            If existing.Equals(Address) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overloads Function ContainsDeleted(ByVal Address As Address) As Boolean
        ' Searches only addresses held in deletedList, which are not visible through Item or
        ' the live list.
        For Each existing As Address In deletedList
            If existing.Equals(Address) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overloads Function Contains(ByVal ID As String) As Boolean
        For Each existing As Address In MyBase.List
            ' Same numeric ID match as Item, so the same CDbl rules apply.
            If existing.ID = CDbl(ID) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overloads Function ContainsDeleted(ByVal ID As String) As Boolean
        For Each existing As Address In deletedList
            If existing.ID = CDbl(ID) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Function ToString() As String
        Return "CustomerAddresses"
    End Function

#End Region

#Region " Shared Factory Methods "

    Friend Shared Function NewCustomerAddresses() As CustomerAddresses
        Return New CustomerAddresses()
    End Function

    Friend Shared Function NewCustomerAddresses(ByVal Customer As Customer) As CustomerAddresses
        Dim result As New CustomerAddresses()
        ' Only this overload records a parent; the other factories leave mParent as Nothing.
        result.mParent = Customer
        Return result
    End Function

    Friend Shared Function GetCustomerAddresses(ByVal dr As IDataReader) As CustomerAddresses
        Dim result As New CustomerAddresses()
        ' The collection fills itself from the caller's reader.
        result.Fetch(dr)
        Return result
    End Function

    Private Sub New()
        AllowSort = True
        AllowNew = True
        AllowEdit = True
        AllowRemove = True

        ' As a child collection it is not saved alone; the parent calls Update.
        MarkAsChild()
    End Sub

    Private Sub Fetch(ByVal dr As IDataReader)

        ' Reads to the end, so every remaining row becomes an address and the reader is left
        ' exhausted.
        Do While dr.Read
            ' Each row is turned into an Address by Address.GetAddress.
            Dim oAddress As Address = Address.GetAddress(dr)
            MyBase.List.Add(oAddress)
        Loop

    End Sub

    Friend Sub Update(ByVal Customer As Customer)

        ' we need to do all of our deletes first
        ' it's possible that we may have one called Doe
        ' which we'll delete and another called Doe which
        ' we'll insert - delete them first so the inserts work
        ' properly
        For Each item As Address In deletedList
            ' Each deleted Address decides in its own Update whether a database delete is
            ' needed.
            item.Update(Customer)
        Next

        ' all deletes are done, clear the list
        deletedList.Clear()

        ' then we can process the inserts and updates
        For Each item As Address In MyBase.List
            ' Every live address is passed to its own Update, which chooses insert, update or
            ' nothing.
            item.Update(Customer)
        Next

    End Sub

#End Region

End Class
