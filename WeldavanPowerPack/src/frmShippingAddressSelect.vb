#Region " Imports "

Imports CustomerPricing
Imports System.Windows.Forms

#End Region

Partial Public Class frmShippingAddressSelect
    Inherits System.Windows.Forms.Form

#Region " Members "

    ''' <summary>
    ''' Lets the user pick one of a customer's addresses from a sortable list and hands the choice
    ''' back through Address. The caller must set Customer before the form loads, because the Load
    ''' handler builds the list from that customer's Addresses. A double-click or Select then looks
    ''' the chosen row up in the same collection and closes with OK. Cancel, or an empty selection,
    ''' closes with Cancel.
    ''' </summary>
    Private mCustomer As Customer
    ''' <summary>
    ''' Stays Nothing until a row is picked, and a cancelled pick does not reset it.
    ''' </summary>
    Private mAddress As Address = Nothing

#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Public properrties "

    Public Property Customer() As Customer
        Get
            Return mCustomer
        End Get
        Set(ByVal Value As Customer)
            ' Nothing is ignored, so the previously set customer is kept.
            If Value IsNot Nothing AndAlso TypeOf Value Is Customer Then
                mCustomer = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Address() As Address
        Get
            Return mAddress
        End Get
    End Property
#End Region


#Region " Private form methods "

    Private Sub frmShippingAddressSelect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetupGrid()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Hide()
    End Sub

    Private Sub dvAddressList_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dvAddressList.DoubleClick, btnSelect.Click
        If dvAddressList.SelectedItems.Count > 0 Then
            ' The item's Key is resolved against the same Addresses collection that SetupGrid
            ' bound, using the ID field named as KeyField there.
            mAddress = mCustomer.Addresses.Item(dvAddressList.SelectedItem.Key)
            DialogResult = DialogResult.OK
        Else
            DialogResult = DialogResult.Cancel
        End If
        Hide()
    End Sub
#End Region

#Region " private helpers "
    Private Sub SetupGrid()
        With dvAddressList
            .UseCustomRowColors = True
            .AllowUserSort = True
            .KeyField = "ID"
            .Columns.Add("Address1", "Address1", 100, HorizontalAlignment.Left, "", False)
            .Columns.Add("Address2", "Address2", 80, HorizontalAlignment.Left, "", False)
            .Columns.Add("Address3", "Address3", 80, HorizontalAlignment.Left, "", False)
            .Columns.Add("City", "City", 100, HorizontalAlignment.Left, "", False)
            .Columns.Add("State", "State", 50, HorizontalAlignment.Left, "", False)
            .Columns.Add("PostalCode", "PostalCode", 75, HorizontalAlignment.Left, "", False)
            .Columns.Add("Country", "Country", 75, HorizontalAlignment.Left, "", False)
            ' Requires Customer to have been set; while mCustomer is still Nothing this line
            ' throws.
            .DataSource = mCustomer.Addresses
        End With
    End Sub
#End Region

End Class
