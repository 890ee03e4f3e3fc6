' Drives the form binder and the list view with small business objects and checks what each
' control shows after a change on either side. Doc carries one required Name and a fixed list of
' choices. Addr and Addrs supply rows keyed by ID, and AddressList exposes the list view's
' protected header-click, add and remove members to the tests. Each binding test puts its controls
' on a form, registers an object with a BinderManager, then changes either a control or the
' object. The list tests bind a collection, a DataTable or an array and read the rows back through
' Cities.
Imports System.Windows.Forms
Imports ActiveControlBinder
Imports CSLA
Imports Xunit

''' <summary>
''' The document forms' bindings (ActiveControlBinder) and the ship-to address list
''' (ActiveListView), driven with small CSLA business objects.
''' </summary>
Public Class BinderTests

    ''' <summary>
    ''' A saved document with a required name.
    ''' </summary>
    Public Class Doc
        Inherits ActiveBusinessBase

        ''' <summary>
        ''' Holds the name directly, so the constructor can set it without raising the setter's
        ''' change notification.
        ''' </summary>
        Private mName As String

        Public Sub New(ByVal Name As String)
            mName = Name
            ' The rule list is pointed at this object, given the Required rule on Name and checked
            ' at once, so a document created with an empty name starts out invalid.
            BrokenRules.SetTargetObject(Me)
            BrokenRules.AddRule(AddressOf ActiveRules.Required, "Name", New RequiredRuleArgs("Name", "Name is required"))
            BrokenRules.CheckRules()
            ' MarkOld makes the document count as saved and clean, which is why the save button
            ' starts disabled even though the name is valid.
            MarkOld()
        End Sub

        Public Property Name() As String
            Get
                Return mName
            End Get
            Set(ByVal Value As String)
                ' Only a real change raises the notification, so writing back the value a control
                ' already shows does not dirty the document.
                If mName <> Value Then
                    mName = Value
                    PropertyChange("Name", Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Fixed choices that the combo box binding names as its list source; index 1 picks Bob.
        ''' </summary>
        Public ReadOnly Property Names() As Object()
            Get
                Return New Object() {"Ann", "Bob"}
            End Get
        End Property
    End Class

    Public Class Addr
        Inherits ActiveBusinessBase

        Private mID As Integer
        Private mCity As String

        Public Sub New(ByVal ID As Integer, ByVal City As String)
            mID = ID
            mCity = City
            ' Marked old so each address arrives as a saved row.
            MarkOld()
        End Sub

        Public ReadOnly Property ID() As Integer
            Get
                Return mID
            End Get
        End Property

        Public ReadOnly Property City() As String
            Get
                Return mCity
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A sortable address list looked up by ID, as a customer's addresses are.
    ''' </summary>
    Public Class Addrs
        Inherits ActiveBusinessCollectionBase

        Public Sub New(ByVal ParamArray Items() As Addr)
            ' Turning sorting on lets a header click reorder the rows; the plain array bound in a
            ' later test has no such switch and ignores clicks.
            AllowSort = True
            For Each a As Addr In Items
                ' Items go straight into the inner list in argument order, so the rows start as
                ' York, Bath, Ayr.
                List.Add(a)
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal ID As String) As Addr
            Get
                For Each a As Addr In List
                    ' The key arrives as text, as a list view key does, and is compared as a
                    ' number after CDbl, so "2" finds ID 2; an unknown ID returns Nothing, and
                    ' text that is not a number makes CDbl throw.
                    If a.ID = CDbl(ID) Then Return a
                Next
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lets a test click a header.
    ''' </summary>
    Private Class AddressList
        Inherits ActiveListView.ActiveListView

        ''' <summary>
        ''' Calls the protected click handler directly, so sorting can be tested without showing a
        ''' window.
        ''' </summary>
        Public Sub ClickHeader(ByVal Column As Integer)
            OnColumnClick(New ColumnClickEventArgs(Column))
        End Sub

        ''' <summary>
        ''' AddItem and RemoveItem are protected in the base list view; these wrappers let a test
        ''' add a row for an object and drop a row by its key.
        ''' </summary>
        Public Sub AddRow(ByVal obj As Object)
            AddItem(obj)
        End Sub

        Public Sub RemoveRow(ByVal Key As String)
            RemoveItem(Key)
        End Sub
    End Class

    ''' <summary>
    ''' The second column of the displayed rows, top to bottom.
    ''' </summary>
    Private Shared Function Cities(ByVal lv As ListView) As String
        Dim s As String = ""
        For Each r As ListViewItem In lv.Items
            ' Joins the second column with commas, so a blank city shows as an empty piece: York
            ' followed by a missing city gives "York,".
            s &= IIf(s = "", "", ",") & r.SubItems(1).Text
        Next
        Return s
    End Function

    <Fact>
    Public Sub DocumentFormBindingsFollowTheObject()
        Dim d As New Doc("Ann")
        ' This binder gets an ErrorProvider, which the broken-rule test reads back through
        ' m.ErrorProvider.
        Using f As New Form, tb As New TextBox, chk As New CheckBox, btn As New Button, m As New BinderManager(New ErrorProvider)
            f.Controls.AddRange(New Control() {tb, chk, btn})
            With m.Add(d, True, Nothing)
                ' The button's Enabled follows IsValid and IsSavable; a fresh document is valid
                ' but clean, so the button starts disabled.
                .Add(btn, "Enabled", "IsValid", "IsSavable")
                .Add("IsDirty", chk)
                .Add("Name", tb, "", False)
            End With
            Assert.Equal("Ann", tb.Text)
            Assert.False(chk.Checked)
            Assert.False(btn.Enabled)

            ' Typing reaches the object at once, with no change of focus, so Name, IsDirty and the
            ' button have all updated before the next assert.
            tb.Text = "Bob"
            Assert.Equal("Bob", d.Name)
            Assert.True(chk.Checked)
            Assert.True(btn.Enabled)

            ' In the reverse direction, setting the property raises PropertyChange and the box
            ' shows the new value.
            d.Name = "Cy"
            Assert.Equal("Cy", tb.Text)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyValueShowsBlankAndBindingsGoOn()
        ' Name starts as Nothing, so the Required rule is broken from construction.
        Dim d As New Doc(Nothing)
        Using f As New Form, other As New TextBox, tb As New TextBox, cb As New ComboBox, dtp As New DateTimePicker, m As New BinderManager
            f.Controls.AddRange(New Control() {other, tb, cb, dtp})
            With m.Add(d)
                .Add("Name", tb, "", False)
                .Add("Name", cb, "Names")
            End With
            ' A second document is registered on its own, so the date picker binds to a name of
            ' Nothing and must show as unchecked.
            m.Add(New Doc(Nothing)).Add("Name", dtp)
            Assert.False(dtp.Checked)
            ' Moving focus into the box and out again must not turn the empty value into any text.
            f.ActiveControl = tb
            f.ActiveControl = other
            Assert.Equal("", tb.Text)

            ' Choosing index 1 writes Bob from Names into the document, and the text box bound to
            ' the same property follows.
            cb.SelectedIndex = 1
            Assert.Equal("Bob", d.Name)
            Assert.Equal("Bob", tb.Text)
            ' Setting the name back to Nothing clears the text box rather than leaving the old
            ' text.
            d.Name = Nothing
            Assert.Equal("", tb.Text)
        End Using
    End Sub

    <Fact>
    Public Sub BrokenRuleDisablesSaveAndShowsItsText()
        Dim d As New Doc("Ann")
        Using f As New Form, tb As New TextBox, btn As New Button, m As New BinderManager(New ErrorProvider)
            f.Controls.AddRange(New Control() {tb, btn})
            With m.Add(d, True, Nothing)
                .Add(btn, "Enabled", "IsValid", "IsSavable")
                .Add("Name", tb, "", False)
            End With
            ' An empty name breaks Required, so IsValid turns false and the error provider shows
            ' the rule's message beside this box.
            tb.Text = ""
            Assert.False(btn.Enabled)
            Assert.Equal("Name is required", m.ErrorProvider.GetError(tb))
        End Using
    End Sub

    <Fact>
    Public Sub EnteringATextBoxSelectsItsText()
        Using f As New Form, other As New TextBox, tb As New TextBox, m As New BinderManager
            f.Controls.AddRange(New Control() {other, tb})
            m.Add(New Doc("Ann")).Add("Name", tb, "", False)
            ' Entering the box selects all of its text, so the selection length equals the length
            ' of Ann, three.
            f.ActiveControl = tb
            Assert.Equal(3, tb.SelectionLength)
        End Using
    End Sub

    <Fact>
    Public Sub AddressListShowsFindsAndSortsOnHeaderClick()
        Dim a As New Addrs(New Addr(1, "York"), New Addr(2, "Bath"), New Addr(3, "Ayr"))
        Using lv As New AddressList
            lv.View = View.Details
            ' With discovery off, only the two columns added below are shown: ID first and City
            ' second.
            lv.AutoDiscover = False
            lv.AllowUserSort = True
            ' Rows are keyed by the ID value as text, which is how Items("2") and RemoveRow("2")
            ' find a row.
            lv.KeyField = "ID"
            lv.Columns.Add("ID", "ID", 50, HorizontalAlignment.Left, "", False)
            lv.Columns.Add("City", "City", 100, HorizontalAlignment.Left, "", False)
            lv.DataSource = a
            Assert.Equal(3, lv.Items.Count)
            Assert.Equal("Bath", lv.Items("2").SubItems(1).Text)

            ' The first click on City sorts ascending and sets header image 0; the second click
            ' reverses to descending with image 1.
            lv.ClickHeader(1)
            Assert.Equal("Ayr,Bath,York", Cities(lv))
            Assert.Equal(0, lv.Columns(1).ImageIndex)
            lv.ClickHeader(1)
            Assert.Equal("York,Bath,Ayr", Cities(lv))
            Assert.Equal(1, lv.Columns(1).ImageIndex)

            ' A row removed by key can be added again; a failed add or bind leaves later adds working.
            lv.RemoveRow("2")
            ' The re-added row goes to the end rather than to its sorted place.
            lv.AddRow(a("2"))
            Assert.Equal("York,Ayr,Bath", Cities(lv))
            ' Adding the same key a second time throws.
            Assert.ThrowsAny(Of Exception)(Sub() lv.AddRow(a("2")))
            ' A row added through Items is shown, and the sort keeps its direction.
            lv.Items.Add(New ActiveListView.ActiveListView.DataItem("X", 2))
            ' The new item has no city, so Cities ends with an empty piece, and the other rows are
            ' back in descending order.
            Assert.Equal("York,Bath,Ayr,", Cities(lv))
            Assert.Equal(1, lv.Columns(1).ImageIndex)
            lv.KeyField = "Town"
            ' Town is not a property of Addr, so binding with it as the key throws.
            Assert.ThrowsAny(Of Exception)(Sub() lv.DataSource = a)
            lv.KeyField = "ID"
            lv.Items.Add(New ActiveListView.ActiveListView.DataItem("Y", 2))
            Assert.Equal("York,Bath,Ayr,", Cities(lv))
        End Using
    End Sub

    <Fact>
    Public Sub AddressListBindsATableAndAnArray()
        Dim t As New DataTable
        t.Columns.Add("ID", GetType(Integer))
        t.Columns.Add("City", GetType(String))
        t.Rows.Add(1, "York")
        t.Rows.Add(2, "Bath")
        t.Rows.Add(3, "Ayr")
        Using lv As New AddressList
            lv.AutoDiscover = False
            lv.KeyField = "ID"
            lv.Columns.Add("ID", "ID", 50, HorizontalAlignment.Left, "", False)
            lv.Columns.Add("City", "City", 100, HorizontalAlignment.Left, "", False)
            ' A third column shows ID again through the D3 format, so ID 2 prints as 002.
            lv.Columns.Add("No", "ID", 50, HorizontalAlignment.Left, "D3", False)
            lv.DataSource = t
            Assert.Equal("002", lv.Items("2").SubItems(2).Text)
            lv.ClickHeader(1)
            Assert.Equal("Ayr,Bath,York", Cities(lv))
            lv.ClickHeader(1)
            Assert.Equal("York,Bath,Ayr", Cities(lv))

            ' A plain array shows an empty city as blank and ignores header clicks.
            lv.DataSource = New Addr() {New Addr(1, "York"), New Addr(2, Nothing)}
            ' The second address has no city and shows blank.
            Assert.Equal("York,", Cities(lv))
            lv.ClickHeader(1)
            Assert.Equal("York,", Cities(lv))

            ' With user sorting off, every bind sorts the same way.
            Dim a As New Addrs(New Addr(1, "York"), New Addr(2, "Bath"))
            lv.AllowUserSort = False
            ' With user sorting off, SortField sets the order; binding the same list twice still
            ' gives Bath before York, so a rebind does not reverse it.
            lv.SortField = "City"
            lv.DataSource = a
            lv.DataSource = a
            Assert.Equal("Bath,York", Cities(lv))
        End Using
    End Sub

End Class
