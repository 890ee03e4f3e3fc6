''' <summary>
''' Stores additional shipping addresses for the customer
''' </summary>
''' <remarks>Customer addresses for drop-shipments, etc.</remarks>
<Serializable()> Public Class Address
	Inherits CSLA.ActiveBusinessBase

   ''' <summary>
   ''' Database key of the address; zero until Fetch loads it or Update reads back the identity
   ''' after an insert.
   ''' </summary>
   Private mID As Integer = 0
   Private mAddress1 As String = ""
   Private mAddress2 As String = ""
   Private mAddress3 As String = ""
   Private mAddress4 As String = ""
   Private mCity As String = ""
   Private mState As String = ""
   Private mPostalCode As String = ""
   Private mCountry As String = ""
   ''' <summary>
   ''' Whether this is the customer's default address; set only by the factory constructor or Fetch,
   ''' since the property has no setter.
   ''' </summary>
   Private mIsDefault As Boolean = False

   #Region " Properties "
   Public ReadOnly Property ID() As Integer
      Get
			Return mID
		End Get
	End Property
   Public Property Address1() As String
      Get
			Return mAddress1
		End Get
      Set(ByVal Value As String)
			' PropertyChange is raised only when the text really changes, so assigning the same
			' value again does not trigger it; the other setters follow the same pattern.
			If mAddress1 <> Value Then
            mAddress1 = Value
            PropertyChange("Address1", Value)
			End If
		End Set
   End Property
   Public Property Address2() As String
      Get
			Return mAddress2
		End Get
      Set(ByVal Value As String)
			If mAddress2 <> Value Then
            mAddress2 = Value
            PropertyChange("Address2", Value)
			End If
		End Set
   End Property
   Public Property Address3() As String
      Get
			Return mAddress3
		End Get
      Set(ByVal Value As String)
			If mAddress3 <> Value Then
            mAddress3 = Value
            PropertyChange("Address3", Value)
			End If
		End Set
   End Property
   Public Property Address4() As String
      Get
			Return mAddress4
		End Get
      Set(ByVal Value As String)
			If mAddress4 <> Value Then
            mAddress4 = Value
            PropertyChange("Address4", Value)
			End If
		End Set
   End Property
   Public Property City() As String
      Get
			Return mCity
		End Get
      Set(ByVal Value As String)
			If mCity <> Value Then
            mCity = Value
            PropertyChange("City", Value)
			End If
		End Set
   End Property
   Public Property State() As String
      Get
			Return mState
		End Get
      Set(ByVal Value As String)
			If mState <> Value Then
            mState = Value
            PropertyChange("State", Value)
			End If
		End Set
   End Property
   Public Property PostalCode() As String
      Get
			Return mPostalCode
		End Get
      Set(ByVal Value As String)
			If mPostalCode <> Value Then
            mPostalCode = Value
            PropertyChange("PostalCode", Value)
			End If
		End Set
   End Property
   Public Property Country() As String
      Get
			Return mCountry
		End Get
      Set(ByVal Value As String)
			If mCountry <> Value Then
            mCountry = Value
            PropertyChange("Country", Value)
			End If
		End Set
   End Property
   Public ReadOnly Property IsDefault() As Boolean
      Get
         Return mIsDefault
		End Get
   End Property
   #End Region

   #Region " Overrides "
   ''' <summary>
   ''' New objects show a placeholder; saved ones show their ID, converted to text implicitly.
   ''' </summary>
   Public Overrides Function ToString() As String
       If Me.IsNew Then
            Return "New Address"
         Else
            Return mID
         End If
	End Function
	#End Region

	#Region " Factory Methods "

   ''' <summary>
   ''' Creates an unsaved child address carrying the given default flag.
   ''' </summary>
   Friend Shared Function NewAddress(ByVal IsDefault As Boolean) As Address
      Return New Address(IsDefault)
	End Function

   ''' <summary>
   ''' Builds an address from the reader's current row; the caller must already have positioned the
   ''' reader on a row.
   ''' </summary>
   Friend Shared Function GetAddress(ByVal dr As IDataReader) As Address
      Dim Addr As New Address
      Addr.Fetch(dr)
      Return Addr
	End Function


   Private Sub New(ByVal IsDefault)
      mIsDefault = IsDefault
      ' Marked as a child, so it is saved by its parent calling Update rather than on its own.
      MarkAsChild()
   End Sub
   Private Sub New()
      MarkAsChild()
   End Sub
#End Region

#Region " Data Access "
   ''' <summary>
   ''' Reads columns by position, so the query must return ID, the four address lines, city, state,
   ''' postal code, country and the default flag in that order; a DBNull in any column makes its
   ''' typed Get throw.
   ''' </summary>
   Private Sub Fetch(ByVal dr As IDataReader)
      With dr
         mID = .GetInt32(0)
         mAddress1 = .GetString(1)
         mAddress2 = .GetString(2)
         mAddress3 = .GetString(3)
         mAddress4 = .GetString(4)
         mCity = .GetString(5)
         mState = .GetString(6)
         mPostalCode = .GetString(7)
         mCountry = .GetString(8)
         mIsDefault = .GetBoolean(9)

         ' Set internal states
         MarkOld()
      End With ' DataReader
   End Sub

   ''' <summary>
   ''' Saves this address for the given customer: nothing happens without changes; a deleted address
   ''' is removed, a new one inserted and an existing one updated, each through a stored procedure.
   ''' </summary>
   Friend Sub Update(ByVal Customer As Customer)

      If Not IsDirty Then Exit Sub

      ' Opened here and closed in the outer Finally on every path, including the early exits
      ' below.
      Dim cn As New System.Data.OleDb.OleDbConnection(DataUtil.GetDataConnectionString)
      cn.Open()
      Try
         Dim cm As System.Data.OleDb.OleDbCommand = cn.CreateCommand
         Try
            cm.CommandType = CommandType.StoredProcedure
            If IsDeleted Then
               ' An address deleted before it was ever saved has no row, so the method just
               ' returns.
               If IsNew Then
                  ' Records not saved to DB cannot be deleted
                  Exit Sub
               End If
               cm.CommandText = "deleteCustomerAddress"
               cm.Parameters.Add("@AddressID", mID)
               cm.ExecuteNonQuery()
               ' After deletion the object counts as new again, so a later save of the same object
               ' would insert it.
               MarkNew()
               Exit Sub
            End If
				If IsNew Then
               cm.CommandText = "addcustomerAddress"
            Else
               cm.CommandText = "updateCustomerAddress"
				End If
            ' Only the update procedure takes the address key, and it is added first.
            If Not IsNew Then
               cm.Parameters.Add("@ID", mID)
				End If
            ' OleDb binds parameters by position, not by name, so the order of these Add calls
            ' must match the parameter order of both procedures.
            cm.Parameters.Add("CustomerID", Customer.ID)
            cm.Parameters.Add("@Address1", mAddress1)
            cm.Parameters.Add("@Address2", mAddress2)
            cm.Parameters.Add("@Address3", mAddress3)
            cm.Parameters.Add("@Address4", mAddress4)
            cm.Parameters.Add("@City", mCity)
            cm.Parameters.Add("@State", mState)
            cm.Parameters.Add("@PostalCode", mPostalCode)
            cm.Parameters.Add("@Country", mCountry)
            cm.Parameters.Add("@Default", mIsDefault)
            cm.ExecuteNonQuery()
            ' The new key is read with @@identity right after the insert on the same connection,
            ' since that value belongs to the session that did the insert.
            If IsNew Then
               cm.Parameters.Clear()
               cm.CommandType = CommandType.Text
               cm.CommandText = "SELECT @@identity as NewID"
					mID = CType(cm.ExecuteScalar, Integer)
				End If
            ' Marks the object saved and unchanged, so a second Update call returns at once.
            MarkOld()
         Finally
            cm.Dispose()
         End Try
      Finally
         cn.Close()
      End Try

	End Sub

#End Region

End Class
