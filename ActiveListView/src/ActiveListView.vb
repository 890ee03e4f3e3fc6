Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.Specialized


''' <summary>
''' Fills a Windows Forms list view from a bound source: DataSource and DataMember resolve to an
''' IList, headers come from a hand-filled or discovered DataColumnHeaderCollection, and DataBind
''' turns each element into a DataItem, reading every column's Field and applying its Format. Each
''' DataItem lives both in the keyed DataItemCollection exposed as Items and in the base item list,
''' and mAddingItems stops the collection's ItemAdded event from rebinding while both are filled.
''' Header clicks call ApplySort on the source's IBindingList, whose ListChanged event rebinds, with
''' mSorting holding that rebind off until sorting ends. Editable columns overlay a shared TextBox
''' or ComboBox chosen by the OnEditDisplay handler.
''' </summary>
Public Class ActiveListView
    Inherits ListView

#Region "Data Binding"

#Region "PUBLIC: Data Binding"

    ''' <summary>
    ''' Raised once per row after it joins the visible list, from both DataBind and AddItem, so a
    ''' handler can restyle the row before EndUpdate repaints.
    ''' </summary>
    Public Event OnAddedItem(ByVal Item As DataItem)

#End Region

#Region "PRIVATE: Data Binding"

    ''' <summary>
    ''' Holds a DataSet, an IListSource such as a DataTable, or a plain IList. InnerDataSource
    ''' resolves it using mDataMember, which names a table only when the source is a DataSet.
    ''' </summary>
    Private mDataSource As Object
    Private mDataMember As String

    ''' <summary>
    ''' Starts True so the first bind that has columns rebuilds the base headers. It is set again
    ''' whenever mColumns changes and cleared once DataBind has copied the headers.
    ''' </summary>
    Private mFieldsChanged As Boolean = True
    Private mAutoDiscover As Boolean = True
    ''' <summary>
    ''' True while DataBind or AddItem put rows into mDataItems, so mDataItems_ItemAdded returns at
    ''' once instead of rebinding for every row.
    ''' </summary>
    Private mAddingItems As Boolean = False

    ''' <summary>
    ''' Its Invalidate event fires on every insert, removal, replacement or clear, and each one
    ''' rebinds through mColumns_Invalidate.
    ''' </summary>
    Private WithEvents mColumns As DataColumnHeaderCollection = New DataColumnHeaderCollection
    Private WithEvents mDataItems As DataItemCollection = New DataItemCollection

    ''' <summary>
    ''' Reassigning this WithEvents field in SetSource moves the ListChanged handler from the old
    ''' list to the new one. It stays Nothing when the source is not an IBindingList, so such
    ''' sources are not rebound when their contents change.
    ''' </summary>
    Private WithEvents mBindingList As IBindingList


    ''' <summary>
    ''' Rebuilds every row from scratch. Both item stores are emptied first, so with no source or no
    ''' columns the list is left empty rather than stale.
    ''' </summary>
    Private Sub DataBind()
        ' SortByColumn sets mSorting while ApplySort raises ListChanged, and returning here keeps
        ' that event from rebinding mid-sort. OnColumnClick rebinds once the sort is done.
        If mSorting Then Exit Sub

        MyBase.Items.Clear()
        mDataItems.Clear()

        If mDataSource Is Nothing Then Exit Sub
        If mColumns.Count = 0 Then Exit Sub

        Me.SuspendLayout()
        Me.BeginUpdate()
        Try

            ' MyBase.Clear drops the base headers as well as the rows. The DataColumnHeader objects
            ' themselves are then added, so width and alignment set on them show directly.
            If mFieldsChanged Then
                mFieldsChanged = False
                MyBase.Clear()

                If mColumns.Count = 0 Then
                    MyBase.Columns.Add(New DataColumnHeader)
                Else
                    For i As Int32 = 0 To mColumns.Count - 1
                        MyBase.Columns.Add(mColumns(i))
                    Next
                End If

            End If

            ' With user sorting off, every bind re-sorts by the column whose Field equals SortField.
            If Not mUserSort Then SortByColumn(GetSortColumn())

            mAddingItems = True
            ' Element x of the resolved list becomes row x, so rows follow the list's current order,
            ' which for a sorted DataView is the sorted order.
            Dim ds As IList = InnerDataSource() ' mDataSource
            For x As Integer = 0 To ds.Count - 1
                Dim row As DataItem = New DataItem

                If mKeyField <> "" Then
                    row.Key = GetField(ds(x), mKeyField).ToString
                    ' GetField reports a missing member as text starting with "No such value", which
                    ' is 13 characters. A KeyField naming nothing readable therefore stops the bind
                    ' with an exception.
                    If Strings.Left(row.Key, 13) = "No such value" Then Throw New Exception("Cannot get key value from property '" & mKeyField & "'")
                End If
                ' The first column fills the item's own Text (sub-item 0) and is never formatted.
                ' Columns 1 onward become added sub-items in header order.
                row.Text = GetField(ds(x), mColumns(0).Field).ToString
                For y As Integer = 1 To mColumns.Count - 1
                    Dim str As String
                    If mColumns(y).Format = "" Then
                        str = GetField(ds(x), mColumns(y).Field).ToString
                    Else
                        ' The raw value is read so that Format can apply to it. For example, a Decimal
                        ' 1234.5 with Format "N2" becomes "1,234.50" under an en-US culture, because
                        ' passing Nothing as the provider uses the current culture.
                        Dim val As Object = GetFieldValue(ds(x), mColumns(y).Field)
                        Try
                            If TypeOf (val) Is IFormattable Then
                                str = DirectCast(val, IFormattable).ToString(mColumns(y).Format, Nothing)
                            Else
                                str = Format(val, mColumns(y).Format)
                            End If
                        Catch ex As Exception
                            ' If formatting throws, the unformatted ToString text is shown instead of
                            ' failing the bind.
                            str = val.ToString
                        End Try
                    End If
                    row.SubItems.Add(str)
                Next
                ' Goes into the keyed collection first, which assigns a GUID key when Key is empty and
                ' throws on a key already present.
                Items.Add(row)

                If mDefaultImageIndex >= 0 Then row.ImageIndex = mDefaultImageIndex

                ' Adding to the base list is what makes the row visible.
                MyBase.Items.Add(row)
                RaiseEvent OnAddedItem(row)
            Next
        Finally
            mAddingItems = False
            Me.EndUpdate()
            Me.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the binding list, rediscovers columns when AutoDiscover is on, then binds.
    ''' Discovery must come first because DataBind draws nothing while mColumns is empty.
    ''' </summary>
    <Category("Data"), RefreshProperties(RefreshProperties.Repaint), TypeConverter("System.Windows.Forms.Design.DataSourceConverter,System.Design")> Public Property DataSource() As Object
        Get
            Return mDataSource
        End Get
        Set(ByVal Value As Object)
            mDataSource = Value

            SetSource()
            If mAutoDiscover Then DoAutoDiscover()
            DataBind()
        End Set
    End Property

    <Category("Data"), Editor("System.Windows.Forms.Design.DataMemberListEditor,System.Design", GetType(System.Drawing.Design.UITypeEditor))> Public Property DataMember() As String
        Get
            Return mDataMember
        End Get
        Set(ByVal Value As String)
            mDataMember = Value

            SetSource()
            If mAutoDiscover Then DoAutoDiscover()
            DataBind()
        End Set
    End Property

    ''' <summary>
    ''' Reads the resolved list rather than mDataSource, so for a DataSet the ListChanged
    ''' subscription follows the view of the selected table.
    ''' </summary>
    Private Sub SetSource()
        Dim ds As IList = InnerDataSource() ' mDataSource

        If TypeOf (ds) Is IBindingList Then
            mBindingList = ds
        Else
            mBindingList = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A DataSet yields the table named by DataMember, or its first table when DataMember is empty.
    ''' Any other IListSource yields its GetList result, anything else is cast to IList, and Nothing
    ''' passes through as Nothing.
    ''' </summary>
    Private Function InnerDataSource() As IList
        If TypeOf (mDataSource) Is DataSet Then
            Dim ds As DataSet = CType(mDataSource, DataSet)
            If Len(mDataMember) > 0 Then
                ' A DataTable's IListSource list is its default DataView, which implements
                ' IBindingList and so supports header sorting and change notification.
                Return DirectCast(ds.Tables(mDataMember), IListSource).GetList
            Else
                Return DirectCast(ds.Tables(0), IListSource).GetList
            End If
        ElseIf TypeOf (mDataSource) Is IListSource Then
            Return DirectCast(mDataSource, IListSource).GetList
        Else
            Return DirectCast(mDataSource, IList)
        End If
    End Function

    ''' <summary>
    ''' Shadows the base Columns so callers and the edit code get DataColumnHeader objects with
    ''' Field, Format and Editable.
    ''' </summary>
    Public ReadOnly Property Columns() As DataColumnHeaderCollection
        Get
            Return mColumns
        End Get
    End Property

    ' private sub: mColumns_Invalidate
    '
    Private Sub mColumns_Invalidate() Handles mColumns.Invalidate
        ' Any header change forces a full header rebuild and rebind, so adding n columns one at a
        ' time binds n times.
        mFieldsChanged = True
        DataBind()
    End Sub

    ''' <summary>
    ''' Switching from off to on discovers columns at once. Switching off empties mColumns, which
    ''' through Invalidate leaves the list blank until columns are added by hand.
    ''' </summary>
    <Category("Data")> Public Property AutoDiscover() As Boolean
        Get
            Return mAutoDiscover
        End Get
        Set(ByVal Value As Boolean)
            If mAutoDiscover = False AndAlso Value = True Then
                mAutoDiscover = Value
                DoAutoDiscover()
            Else
                mAutoDiscover = Value
                If mAutoDiscover = False Then
                    mColumns.Clear()
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Discovery replaces any existing headers. A DataView yields one header per table column, and
    ''' any other list is inspected through its first element.
    ''' </summary>
    Private Sub DoAutoDiscover()
        Dim ds As IList = InnerDataSource() 'mDataSource

        mColumns.Clear()
        If ds Is Nothing Then
            Exit Sub
        ElseIf TypeOf (ds) Is DataView Then
            DoAutoDiscover(DirectCast(ds, DataView))
        Else
            DoAutoDiscover(ds)
        End If

    End Sub

    ''' <summary>
    ''' Header text is the column Caption and Field is the ColumnName, so GetField can index the
    ''' DataRowView by name.
    ''' </summary>
    Private Sub DoAutoDiscover(ByVal ds As DataView)
        For n As Int32 = 0 To ds.Table.Columns.Count - 1
            Dim h As DataColumnHeader = New DataColumnHeader
            h.Text = ds.Table.Columns(n).Caption
            h.Field = ds.Table.Columns(n).ColumnName
            mColumns.Add(h)
        Next
    End Sub

    Private Sub DoAutoDiscover(ByVal ds As IList)
        ' An empty list adds no headers, so nothing is drawn until columns exist.
        If ds.Count > 0 Then
            Dim o As Object = ds(0)
            ' A primitive element such as an Integer or Double gets one "Value" header, and a
            ' string gets one "Text" header, both with an empty Field, because GetField shows such
            ' elements whole. Decimal and DateTime are not primitive and take the reflection path.
            If TypeOf (o) Is ValueType AndAlso o.GetType.IsPrimitive Then
                Dim c As DataColumnHeader = New DataColumnHeader
                c.Text = "Value"
                mColumns.Add(c)
            ElseIf TypeOf (o) Is String Then
                Dim c As DataColumnHeader = New DataColumnHeader
                c.Text = "Text"
                mColumns.Add(c)
            Else
                Dim i As Int32
                Dim f() As System.Reflection.FieldInfo
                Dim p() As System.Reflection.PropertyInfo
                Dim t As Type = o.GetType
                ' Public properties come first, then public fields, each added by name. That Add
                ' overload uses the name as both header text and Field.
                p = t.GetProperties()
                If UBound(p) >= 0 Then
                    For i = 0 To UBound(p)
                        mColumns.Add(p(i).Name)
                    Next
                End If
                f = t.GetFields()
                If UBound(f) >= 0 Then
                    For i = 0 To UBound(f)
                        mColumns.Add(f(i).Name)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A DataRowView is indexed by column name, and primitives and strings are shown whole whatever
    ''' the field name. Other objects are read by public property, falling back to a public field of
    ''' the same name.
    ''' </summary>
    Private Function GetField(ByVal obj As Object, ByVal FieldName As String) As String
        If TypeOf (obj) Is DataRowView Then
            Dim drv As DataRowView = DirectCast(obj, DataRowView)
            ' A DBNull value in the row gives an empty string here.
            Return drv(FieldName).ToString
        ElseIf TypeOf (obj) Is ValueType AndAlso obj.GetType.IsPrimitive Then
            Return obj.ToString
        ElseIf TypeOf (obj) Is String Then
            Return CType(obj, String)
        Else
            Try
                Dim pi As System.Reflection.PropertyInfo
                Dim fi As System.Reflection.FieldInfo

                Dim t As Type = obj.GetType()
                pi = t.GetProperty(FieldName)

                ' A write-only property counts as missing, so a field of that name is tried
                ' instead.
                If pi Is Nothing OrElse pi.CanRead = False Then

                    fi = t.GetField(FieldName)
                    If fi Is Nothing Then
                        ' This marker is shown as the cell value, and callers test its first 13
                        ' characters to detect a bad key field.
                        Return "No such value " & FieldName
                    Else
                        Return Convert.ToString(fi.GetValue(obj))
                    End If
                Else
                    Return Convert.ToString(pi.GetValue(obj, Nothing))
                End If
            Catch ex As Exception
                ' A getter that throws does not stop the bind; the exception message becomes the
                ' cell text.
                Return ex.Message
            End Try
        End If
    End Function

    ' private sub: mBindingList_ListChanged
    '
    Private Sub mBindingList_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles mBindingList.ListChanged
        ' Any change the binding list reports, including the sort applied by SortByColumn,
        ' rebuilds the whole list. DataBind itself skips the rebuild while a sort is running.
        DataBind()
    End Sub


#End Region


#End Region

#Region "Data Sorting"


#Region "PRIVATE: Data Sorting"
    ''' <summary>
    ''' When True, sorting happens only on header clicks. When False, each DataBind sorts by
    ''' SortField and clicks do nothing.
    ''' </summary>
    Private mUserSort As Boolean = True

    Private mSortField As String = ""

    Private mImageList As ImageList = New ImageList()
    ''' <summary>
    ''' Index of the column whose header currently shows an arrow, or -1 for none, so that arrow can
    ''' be cleared when another column is sorted.
    ''' </summary>
    Private mLastSorted As Integer = -1
    Private mSorting As Boolean = False

    ' private sub: InitSorting
    '
    Private Sub InitSorting()
        mImageList = New ImageList()
        mImageList.ImageSize = New Size(8, 8)
        mImageList.TransparentColor = Color.Magenta
        ' Index 0 holds the bitmap from GetArrowBitmap(True) and index 1 the one from
        ' GetArrowBitmap(False); magenta pixels are drawn transparent.
        mImageList.Images.Add(ListViewHelper.GetArrowBitmap(True))
        mImageList.Images.Add(ListViewHelper.GetArrowBitmap(False))
    End Sub

#End Region

#Region "PUBLIC: Data Sorting"

    Public Property AllowUserSort() As Boolean
        Get
            Return mUserSort
        End Get
        Set(ByVal Value As Boolean)
            mUserSort = Value
        End Set
    End Property

    ''' <summary>
    ''' Matched against each header's Field, not its text, when user sorting is off.
    ''' </summary>
    Public Property SortField() As String
        Get
            Return mSortField
        End Get
        Set(ByVal Value As String)
            mSortField = Value
        End Set
    End Property

    ' protected sub: OnColumnClick
    '
    Protected Overrides Sub OnColumnClick(ByVal e As System.Windows.Forms.ColumnClickEventArgs)
        ' The base handler and any ColumnClick subscribers run even when user sorting is off.
        MyBase.OnColumnClick(e)
        If Not mUserSort Then Exit Sub

        SortByColumn(e.Column, True)
        ' The sort's own ListChanged rebind was skipped under mSorting, so the rows are rebuilt
        ' here in the new order.
        DataBind()
    End Sub

    ''' <summary>
    ''' Returns the index of the first header whose Field equals SortField, or -1 when SortField is
    ''' empty or no header matches.
    ''' </summary>
    Private Function GetSortColumn() As Integer
        If mSortField = "" Then Return -1
        For x As Integer = 0 To mColumns.Count - 1
            Dim header As DataColumnHeader = mColumns(x)
            If header.Field = mSortField Then
                Return x
            End If
            header = Nothing
        Next
        Return -1
    End Function

    ' private sub: SortByColumn
    '
    Private Sub SortByColumn(ByVal column As Integer, Optional ByVal Toggle As Boolean = False)
        If mSorting Then Exit Sub
        mSorting = True

        If column >= 0 Then
            ' Sorting relies on the resolved list being an IBindingList, as a DataView is. Any
            ' other list, or an empty one, leaves the sort state and arrows untouched.
            Dim ds As IBindingList = TryCast(InnerDataSource(), IBindingList)
            If ds Is Nothing OrElse ds.Count = 0 Then GoTo exit_sub

            ' The sort property is found by the column's Field, case-sensitively, among the
            ' properties of the first element, which for a DataRowView are its table's columns.
            Dim propDesc As PropertyDescriptor = _
                TypeDescriptor.GetProperties(ds(0)).Find(mColumns(column).Field, False)

            ' Clicking the already-sorted property toggles direction, so two clicks on one header
            ' give ascending, then descending. Without Toggle, as on a rebind, it keeps its direction.
            If propDesc.Equals(ds.SortProperty) Then
                If Not Toggle Then
                    ds.ApplySort(propDesc, ds.SortDirection)
                ElseIf ds.SortDirection = ListSortDirection.Ascending Then
                    ds.ApplySort(propDesc, ListSortDirection.Descending)
                Else
                    ds.ApplySort(propDesc, ListSortDirection.Ascending)
                End If
            Else
                ' A different column clears the old arrow and starts ascending.
                If mLastSorted <> -1 Then _
                    ListViewHelper.ShowHeaderIcon(Me, mLastSorted, SortOrder.None)
                ds.ApplySort(propDesc, ListSortDirection.Ascending)
            End If
            ' The direction read back from the list after ApplySort decides which arrow shows.
            ListViewHelper.SetHeaderImageList(Me, mImageList)
            ListViewHelper.ShowHeaderIcon(Me, column, _
                IIf(ds.SortDirection = ListSortDirection.Ascending, _
                    SortOrder.Ascending, SortOrder.Descending))
            mLastSorted = column
        End If
exit_sub:
        mSorting = False
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Base handling runs only when ListViewHelper.CustomWndProc returns True for the message.
        If ListViewHelper.CustomWndProc(Me, m) Then
            MyBase.WndProc(m)
        End If
    End Sub

#End Region

#End Region

#Region "Item and SubItems"
#Region "PRIVATE: Item and SubItems"
    Private mKeyField As String = ""

#End Region
#Region "PUBLIC: Item and SubItems"
    ''' <summary>
    ''' Names the member read as each row's key. When it is empty, rows get GUID keys from
    ''' DataItemCollection.
    ''' </summary>
    <Category("Data")> Public Property KeyField() As String
        Get
            Return mKeyField
        End Get
        Set(ByVal Value As String)
            mKeyField = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when no row or several rows are selected.
    ''' </summary>
    Public ReadOnly Property SelectedItem() As DataItem
        Get
            If Me.SelectedItems.Count = 1 Then
                Return DirectCast(Me.SelectedItems(0), DataItem)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Items. This keyed collection mirrors the rows, while the base list, reached
    ''' as MyBase.Items, holds what is displayed.
    ''' </summary>
    Public ReadOnly Property Items() As DataItemCollection
        Get
            Return mDataItems
        End Get
    End Property

#End Region
#End Region

#Region "Row Colors"
#Region "PRIVATE: Row Colors"
    Private mUseCustomRowColors As Boolean = False
    Private mOddRowColor As Color = Color.Wheat
    Private mEvenRowColor As Color = Color.LightGoldenrodYellow

#End Region
#Region "PUBLIC: Row Colors"
    Public Property UseCustomRowColors() As Boolean
        Get
            Return mUseCustomRowColors
        End Get
        Set(ByVal Value As Boolean)
            mUseCustomRowColors = Value
        End Set
    End Property

    Public Property OddRowColor() As Color
        Get
            Return mOddRowColor
        End Get
        Set(ByVal Value As Color)
            mOddRowColor = Value
        End Set
    End Property

    Public Property EvenRowColor() As Color
        Get
            Return mEvenRowColor
        End Get
        Set(ByVal Value As Color)
            mEvenRowColor = Value
        End Set
    End Property

#End Region
#End Region

#Region "Images"
#Region "PRIVATE: Images"
    Private mDefaultImageIndex As Integer = -1
#End Region
#Region "PUBLIC: Images"
    ''' <summary>
    ''' Image index given to every row on bind, add and update; a negative value leaves the row's
    ''' image unset.
    ''' </summary>
    Public Property DefaultImageIndex() As Integer
        Get
            Return mDefaultImageIndex
        End Get
        Set(ByVal Value As Integer)
            mDefaultImageIndex = Value
        End Set
    End Property
#End Region
#End Region

#Region "Editable"
#Region "PRIVATE: Editable"
    ''' <summary>
    ''' One TextBox and one ComboBox are created once, hosted as child controls, and moved over
    ''' whichever cell is being edited.
    ''' </summary>
    Private WithEvents txtEdit As System.Windows.Forms.TextBox = New System.Windows.Forms.TextBox
    Private WithEvents cboEdit As System.Windows.Forms.ComboBox = New System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Together with mColumn, identifies the cell under edit; the Leave handlers write back to this
    ''' cell.
    ''' </summary>
    Private mItem As DataItem
    Private mColumn As Int32 = -1
    ''' <summary>
    ''' Set while OnEditDisplay runs, so ComboBox changes made by that handler do not raise
    ''' OnEditValueChanged.
    ''' </summary>
    Private mBusy As Boolean = False


    ' private sub: InitEditable
    '
    Private Sub InitEditable()
        txtEdit.Visible = False
        Me.Controls.Add(txtEdit)

        cboEdit.Visible = False
        cboEdit.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown
        Me.Controls.Add(cboEdit)
    End Sub

    Private Sub DataListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' mItem is updated whenever a row is clicked, even when the clicked cell turns out not to
        ' be editable.
        Dim item As DataItem = GetItemAt(e.X, e.Y)
        If Not item Is Nothing Then
            mItem = item

            ' A negative index means the point hit no sub-item, so the click is ignored.
            Dim subitem As Int32 = ListViewHelper.GetListViewSubItem(Me, New Point(e.X, e.Y))
            If subitem < 0 Or subitem >= Me.Columns.Count Then Exit Sub

            If Me.Columns(subitem).Editable Then
                ' The editor takes the row's top and height and the column's width. X starts at 2
                ' and adds each column to the left, so with widths 100 and 80 the third column's
                ' editor starts at 182.
                Dim bounds As Rectangle = mItem.Bounds
                bounds.Width = Me.Columns(subitem).Width
                bounds.X = 2
                Dim n As Int32
                For n = 0 To subitem - 1
                    bounds.X += Me.Columns(n).Width
                Next
                mColumn = subitem

                Dim t As ControlType = ControlType.None
                ' An editor still open from an earlier click is hidden first, and the ComboBox
                ' list is emptied so the handler can refill it.
                mBusy = True
                If txtEdit.Visible Then
                    txtEdit.Visible = False
                ElseIf cboEdit.Visible Then
                    cboEdit.Visible = False
                    cboEdit.Items.Clear()
                End If
                ' The handler sets the control type by reference. Left at None, no editor appears,
                ' so a column marked Editable still needs a handler.
                RaiseEvent OnEditDisplay(Me.mItem, Me.Columns.Item(mColumn), t)
                mBusy = False

                Select Case t
                    Case ControlType.Combobox
                        cboEdit.Bounds = bounds
                        cboEdit.Text = mItem.SubItems.Item(mColumn).Text
                        cboEdit.Visible = True
                        cboEdit.BringToFront()
                        cboEdit.Focus()
                    Case ControlType.Textbox
                        txtEdit.Bounds = bounds
                        txtEdit.Text = mItem.SubItems.Item(mColumn).Text
                        txtEdit.Visible = True
                        txtEdit.BringToFront()
                        txtEdit.Focus()
                End Select
            End If
        End If
    End Sub

    Private Sub txtEdit_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEdit.Leave
        ' Losing focus commits the typed text into the cell only, then tells listeners through
        ' OnEditHide.
        mItem.SubItems.Item(mColumn).Text = txtEdit.Text
        txtEdit.Visible = False
        RaiseEvent OnEditHide(Me.mItem, Me.Columns.Item(mColumn))
    End Sub

    Private Sub txtEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtEdit.KeyPress
        Select Case e.KeyChar
            Case ChrW(Keys.Escape)
                ' Escape refills the box with the cell's text, discarding what was typed. Enter
                ' hides the box and keeps the text.
                txtEdit.Text = mItem.SubItems.Item(mColumn).Text
                txtEdit.Visible = False
            Case ChrW(Keys.Enter)
                txtEdit.Visible = False
        End Select
    End Sub

    Private Sub cboEdit_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboEdit.SelectedValueChanged
        ' Suppressed while mBusy is set, so changes made during setup are not reported as user
        ' edits.
        If mBusy Then
            Exit Sub
        Else
            RaiseEvent OnEditValueChanged(Me.mItem, Me.Columns(mColumn), cboEdit.SelectedItem)
        End If
    End Sub

    Private Sub cboEdit_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboEdit.Leave
        ' Commits whatever the combo shows, typed or picked, then empties its list so the next
        ' OnEditDisplay handler starts from nothing.
        mItem.SubItems.Item(mColumn).Text = cboEdit.Text
        cboEdit.Visible = False
        cboEdit.Items.Clear()
        RaiseEvent OnEditHide(Me.mItem, Me.Columns.Item(mColumn))
    End Sub
#End Region
#Region "PUBLIC: Editable"
    ''' <summary>
    ''' OnEditValueChanged reports the ComboBox selection while it is open. OnEditHide follows each
    ''' commit on Leave.
    ''' </summary>
    Public Event OnEditValueChanged(ByVal Item As DataItem, ByVal Column As DataColumnHeader, ByVal Value As String)
    Public Event OnEditHide(ByVal Item As DataItem, ByVal Column As DataColumnHeader)
    ''' <summary>
    ''' A handler may fill the ComboBox items and must set Control to choose the editor for this
    ''' cell.
    ''' </summary>
    Public Event OnEditDisplay(ByVal Item As DataItem, ByVal Column As DataColumnHeader, ByRef Control As ControlType)

    ''' <summary>
    ''' Returns Nothing unless an editor is visible, so it tells whether a cell edit is in progress.
    ''' </summary>
    Public ReadOnly Property ItemInEdit() As DataItem
        Get
            If txtEdit.Visible OrElse cboEdit.Visible Then
                Return mItem
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ComboBox() As ComboBox
        Get
            Return cboEdit
        End Get
    End Property
    Public ReadOnly Property TextBox() As TextBox
        Get
            Return txtEdit
        End Get
    End Property

    Public Enum ControlType
        None
        Combobox
        Textbox
    End Enum
#End Region
#End Region

    Public Sub New()
        MyBase.New()

        ' set defaults
        Me.View = Windows.Forms.View.Details

        Me.FullRowSelect = True
        Me.MultiSelect = False

        ' we are not actively looking to select something
        Me.HideSelection = False

        Me.Size = New System.Drawing.Size(296, 216)
        ' Builds the sort arrow images and adds the hidden editors as children, both of which are
        ' needed before the first header click or cell edit.
        InitSorting()
        InitEditable()
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Clearing mColumns raises Invalidate, and the rebind it triggers empties the rows.
    ''' MyBase.Clear then drops the base headers.
    ''' </summary>
    Public Sub Clear()
        mColumns.Clear()
        MyBase.Clear()
        mDataItems.Clear()
    End Sub

    ''' <summary>
    ''' Appends one object as a row without rebinding, using the same key and formatting rules as
    ''' DataBind, then selects it and scrolls to it. It needs at least one column, and a duplicate
    ''' key makes DataItemCollection throw.
    ''' </summary>
    Protected Sub AddItem(ByVal obj As Object)
        Me.SuspendLayout()
        Me.BeginUpdate()
        mAddingItems = True
        Try

            Dim header As DataColumnHeader
            Dim row As DataItem = New DataItem

            header = mColumns(0)
            If mKeyField <> "" Then
                row.Key = GetField(obj, mKeyField).ToString
                If Strings.Left(row.Key, 13) = "No such value" Then Throw New Exception("Cannot get key value from property '" & mKeyField & "'")
            End If
            row.Text = GetField(obj, header.Field).ToString
            For y As Integer = 1 To mColumns.Count - 1
                header = mColumns(y)
                Dim str As String
                If header.Format = "" Then
                    str = GetField(obj, header.Field).ToString
                Else
                    Dim val As Object = GetFieldValue(obj, header.Field)
                    Try
                        If TypeOf (val) Is IFormattable Then
                            str = DirectCast(val, IFormattable).ToString(header.Format, Nothing)
                        Else
                            str = Format(val, header.Format)
                        End If
                    Catch ex As Exception
                        str = val.ToString
                    End Try
                End If
                row.SubItems.Add(str)
            Next
            Items.Add(row)

            If mDefaultImageIndex >= 0 Then row.ImageIndex = mDefaultImageIndex

            MyBase.Items.Add(row)
            RaiseEvent OnAddedItem(row)

            row.Selected = True
            row.EnsureVisible()
        Finally
            mAddingItems = False
            Me.EndUpdate()
            Me.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the row whose key matches the object's KeyField value by linear search and rewrites
    ''' its cells. An object with no matching row is handed to AddItem instead.
    ''' </summary>
    Protected Sub UpdateItem(ByVal obj As Object)
        Me.SuspendLayout()
        Me.BeginUpdate()

        Dim header As DataColumnHeader = mColumns(0)
        Dim row As DataItem
        Dim key As String

        If mKeyField <> "" Then
            key = GetField(obj, mKeyField).ToString
            If Strings.Left(key, 13) = "No such value" Then Throw New Exception("Cannot get key value from property '" & mKeyField & "'")
        End If
        row = Nothing
        For x As Int32 = 0 To Items.Count - 1
            If Items(x).Key = key Then
                row = Items(x)
                Exit For
            End If
        Next
        ' EndUpdate and ResumeLayout come first here because AddItem opens its own update pair.
        If row Is Nothing Then
            Me.EndUpdate()
            Me.ResumeLayout()
            AddItem(obj)
            Exit Sub
        End If

        row.Key = key
        row.Text = GetField(obj, header.Field).ToString

        For y As Integer = 0 To mColumns.Count - 1
            header = mColumns(y)
            Dim str As String
            If header.Format = "" Then
                str = GetField(obj, header.Field).ToString
            Else
                Dim val As Object = GetFieldValue(obj, header.Field)
                Try
                    If TypeOf (val) Is IFormattable Then
                        str = DirectCast(val, IFormattable).ToString(header.Format, Nothing)
                    Else
                        str = Format(val, header.Format)
                    End If
                Catch ex As Exception
                    str = val.ToString
                End Try
            End If
            row.SubItems(y).Text = str
        Next

        If mDefaultImageIndex >= 0 Then row.ImageIndex = mDefaultImageIndex

        row.Selected = True
        row.EnsureVisible()

        Me.EndUpdate()
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Removes the first row with this key from the keyed collection, whose ItemRemoved handler
    ''' takes it off the display.
    ''' </summary>
    Protected Sub RemoveItem(ByVal Key As String)
        Me.SuspendLayout()
        Me.BeginUpdate()

        For x As Int32 = 0 To Items.Count - 1
            If Items(x).Key = Key Then
                Items.Remove(Items(x))
                Exit For
            End If
        Next
        Me.EndUpdate()
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Matches the object's KeyField value to a row and picks the neighbour to select before the
    ''' row's index changes. It then removes the row from the keyed collection, whose ItemRemoved
    ''' handler takes it off the display.
    ''' </summary>
    Protected Sub RemoveItem(ByVal obj As Object)
        Me.SuspendLayout()
        Me.BeginUpdate()

        Dim header As DataColumnHeader = mColumns(0)
        Dim key As String

        If mKeyField <> "" Then
            key = GetField(obj, mKeyField).ToString
            If Strings.Left(key, 13) = "No such value" Then Throw New Exception("Cannot get key value from property '" & mKeyField & "'")
        End If
        Dim row As DataItem = Nothing
        For x As Int32 = 0 To Items.Count - 1
            If Items(x).Key = key Then
                row = Items(x)
                Exit For
            End If
        Next
        If Not row Is Nothing Then
            Dim itm As DataItem = GetNextItemBeforeDelete(row)
            Items.Remove(row)
            If Not itm Is Nothing Then
                itm.Selected = True
                itm.EnsureVisible()
            End If
        End If
        Me.EndUpdate()
        Me.ResumeLayout()
    End Sub

    Private Sub mDataItems_ItemAdded(ByVal itm As ActiveListView.DataItem) Handles mDataItems.ItemAdded
        ' Only rows added from outside DataBind and AddItem get this far, such as through
        ' Items.Add(DataItem). For those, the whole list is rebuilt from the source and re-sorted,
        ' and a row the source does not hold is added back after it.
        If mAddingItems Then Exit Sub
        Dim k As String = itm.Key
        DataBind()

        ' With user sorting on, the last clicked column is re-applied in its direction; otherwise
        ' the SortField column is used.
        If mUserSort Then
            SortByColumn(mLastSorted)
        Else
            SortByColumn(GetSortColumn())
        End If

        If Items(k) Is Nothing Then
            mAddingItems = True
            Items.Add(itm)
            mAddingItems = False
            MyBase.Items.Add(itm)
        End If
        itm = Items(k)
    End Sub

    ''' <summary>
    ''' Chooses the next row, or the previous one when itm is last. With five rows, removing index 4
    ''' selects index 3 and removing index 1 selects index 2. Returns Nothing when there are not at
    ''' least two rows.
    ''' </summary>
    Public Function GetNextItemBeforeDelete(ByVal itm As DataItem) As DataItem
        Dim ret As DataItem = Nothing

        If Items.Count > 1 Then
            If itm.Index = MyBase.Items.Count - 1 Then
                ' item is last, move to previous
                ret = DirectCast(MyBase.Items(itm.Index - 1), DataItem)
            Else
                ' move to next item
                ret = DirectCast(MyBase.Items(itm.Index + 1), DataItem)
            End If
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Keeps the display in step with the keyed collection. The neighbour is found while itm still
    ''' has its index, then itm leaves the base list.
    ''' </summary>
    Private Sub mDataItems_ItemRemoved(ByVal itm As ActiveListView.DataItem) Handles mDataItems.ItemRemoved
        ' need to remove item from listview,
        ' and remember the next nearest item and select it

        Dim nextitem As ListViewItem
        If Items.Count > 1 Then
            If itm.Index = MyBase.Items.Count - 1 Then
                ' item is last, move to previous
                nextitem = MyBase.Items(itm.Index - 1)
            Else
                ' move to next item
                nextitem = MyBase.Items(itm.Index + 1)
            End If
        End If
        MyBase.Items.Remove(itm)
        Me.Refresh()

        If Not nextitem Is Nothing Then
            nextitem.EnsureVisible()
            nextitem.Selected = True
        End If

    End Sub

    ''' <summary>
    ''' Does the same lookup as GetField's DataRowView and reflection branches but returns the raw
    ''' value, so a column Format can work on numbers and dates. A missing member still comes back
    ''' as the "No such value" text.
    ''' </summary>
    Private Function GetFieldValue(ByVal obj As Object, ByVal FieldName As String) As Object
        If TypeOf (obj) Is DataRowView Then Return DirectCast(obj, DataRowView)(FieldName)
        Try
            Dim pi As System.Reflection.PropertyInfo
            Dim fi As System.Reflection.FieldInfo

            Dim t As Type = obj.GetType()
            pi = t.GetProperty(FieldName)

            If pi Is Nothing OrElse pi.CanRead = False Then

                fi = t.GetField(FieldName)
                If fi Is Nothing Then
                    Return "No such value " & FieldName
                Else
                    Return fi.GetValue(obj)
                End If
            Else
                Return pi.GetValue(obj, Nothing)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

#End Region

#Region "Columns"

    ''' <summary>
    ''' CollectionBase calls the On...Complete overrides after each change, and each one raises
    ''' Invalidate so the owning control rebinds.
    ''' </summary>
    Public Class DataColumnHeaderCollection
        Inherits CollectionBase

        Public Event Invalidate()
        Protected Sub OnInvalidate()
            RaiseEvent Invalidate()
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As DataColumnHeader
            Get
                Return CType(List.Item(Index), DataColumnHeader)
            End Get
        End Property


        ''' <summary>
        ''' With only a field name, the name doubles as the header text. Overloads without a Width
        ''' leave the ColumnHeader default width.
        ''' </summary>
        Overloads Sub Add(ByVal Field As String, Optional ByVal Alignment As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal Format As String = "", Optional ByVal Editable As Boolean = False)
            Dim column As DataColumnHeader = New DataColumnHeader

            ' set all values
            column.Text = Field
            column.Field = Field
            column.TextAlign = Alignment
            column.Format = Format
            column.Editable = Editable

            List.Add(column)
        End Sub

        Overloads Sub Add(ByVal Field As String, ByVal Width As Integer, Optional ByVal Alignment As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal Format As String = "", Optional ByVal Editable As Boolean = False)
            Dim column As DataColumnHeader = New DataColumnHeader

            ' set all values
            column.Text = Field
            column.Field = Field
            column.Width = Width
            column.TextAlign = Alignment
            column.Format = Format
            column.Editable = Editable

            List.Add(column)
        End Sub

        ''' <summary>
        ''' Text sets the header caption, while Field names the member that is read.
        ''' </summary>
        Overloads Sub Add(ByVal Text As String, ByVal Field As String, Optional ByVal Alignment As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal Format As String = "", Optional ByVal Editable As Boolean = False)
            Dim column As DataColumnHeader = New DataColumnHeader

            column.Text = Text
            column.Field = Field
            column.TextAlign = Alignment
            column.Format = Format
            column.Editable = Editable

            List.Add(column)
        End Sub

        Overloads Sub Add(ByVal Text As String, ByVal Field As String, ByVal Width As Integer, Optional ByVal Alignment As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal Format As String = "", Optional ByVal Editable As Boolean = False)
            Dim column As DataColumnHeader = New DataColumnHeader

            column.Text = Text
            column.Field = Field
            column.Width = Width
            column.TextAlign = Alignment
            column.Format = Format
            column.Editable = Editable

            List.Add(column)
        End Sub

        Overloads Sub Add(ByVal Item As DataColumnHeader)
            List.Add(Item)
        End Sub
        Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
            OnInvalidate()
        End Sub
        Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
            OnInvalidate()
        End Sub
        Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
            OnInvalidate()
        End Sub
        Protected Overrides Sub OnClearComplete()
            OnInvalidate()
        End Sub

    End Class

    ''' <summary>
    ''' Field names the member or data column that is read. Format goes to IFormattable.ToString or
    ''' Format, with empty meaning plain text. Editable allows the in-place editor on mouse up.
    ''' </summary>
    Public Class DataColumnHeader
        Inherits ColumnHeader

        Private mField As String = ""
        Private mFormat As String = ""
        Private mEditable As Boolean = False
        Public Sub New()
            MyBase.New()
        End Sub

        Public Property Field() As String
            Get
                Return mField
            End Get
            Set(ByVal Value As String)
                mField = Value
            End Set
        End Property

        Public Property Format() As String
            Get
                Return mFormat
            End Get
            Set(ByVal Value As String)
                mFormat = Value
            End Set
        End Property

        Public Property Editable() As Boolean
            Get
                Return mEditable
            End Get
            Set(ByVal Value As Boolean)
                mEditable = Value
            End Set
        End Property
    End Class

#End Region

#Region "Items and SubItems"

    ''' <summary>
    ''' Keeps DataItems both by key in a Hashtable and by position in an ArrayList, rather than in
    ''' the base class storage. Keys must be unique, and Count comes from the Hashtable.
    ''' </summary>
    Public Class DataItemCollection
        Inherits NameObjectCollectionBase

        Public Delegate Sub ItemRemovedEventHandler(ByVal itm As DataItem)
        Public Event ItemRemoved As ItemRemovedEventHandler

        Public Delegate Sub ItemAddedEventHandler(ByVal itm As DataItem)
        Public Event ItemAdded As ItemAddedEventHandler

        Public Delegate Sub ItemsClearedEventHandler()
        Public Event ItemsCleared As ItemsClearedEventHandler

        ''' <summary>
        ''' Returns Nothing for an unknown key, as Hashtable does.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As DataItem
            Get
                Return mItemsKey.Item(Key)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As DataItem
            Get
                Return mItemsIndex.Item(Index)
            End Get
        End Property

        Private mItemsKey As Hashtable = New Hashtable
        Private mItemsIndex As ArrayList = New ArrayList

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The text-only and key-plus-text overloads store the item without raising ItemAdded.
        ''' </summary>
        Overloads Sub Add(ByVal Text As String)
            Dim itm As DataItem = New DataItem
            itm.Key = Guid.NewGuid().ToString
            itm.Text = Text
            mItemsKey.Add(itm.Key, itm)
            mItemsIndex.Add(itm)
        End Sub
        Overloads Sub Add(ByVal Key As String, ByVal Text As String)
            If mItemsKey.Contains(Key) Then
                Throw New Exception("Key " & Key & " already in list")
            End If
            Dim itm As DataItem = New DataItem
            itm.Key = Key
            itm.Text = Text
            mItemsKey.Add(itm.Key, itm)
            mItemsIndex.Add(itm)
        End Sub
        ''' <summary>
        ''' An empty or Nothing key is replaced by a new GUID, and a key already stored throws
        ''' before anything changes. Only this overload raises ItemAdded.
        ''' </summary>
        Overloads Function Add(ByVal itm As DataItem) As DataItem
            If itm.Key = "" Then
                itm.Key = Guid.NewGuid().ToString
            Else
                If mItemsKey.Contains(itm.Key) Then
                    Throw New Exception("Key " & itm.Key & " already in list")
                End If
            End If
            mItemsKey.Add(itm.Key, itm)
            mItemsIndex.Add(itm)
            RaiseEvent ItemAdded(itm)
            Return itm
        End Function
        ''' <summary>
        ''' Raises ItemRemoved, which in the control takes the row off the display and selects a
        ''' neighbour.
        ''' </summary>
        Overloads Sub Remove(ByVal itm As DataItem)
            mItemsKey.Remove(itm.Key)
            mItemsIndex.Remove(itm)
            RaiseEvent ItemRemoved(itm)
        End Sub
        ''' <summary>
        ''' Unlike Remove(DataItem), an unknown key throws.
        ''' </summary>
        Overloads Sub Remove(ByVal Key As String)
            If mItemsKey.Contains(Key) = False Then
                Throw New Exception("Key " & Key & " not in list")
            End If
            Dim itm As DataItem = mItemsKey.Item(Key)
            mItemsKey.Remove(Key)
            mItemsIndex.Remove(itm)
            RaiseEvent ItemRemoved(itm)
        End Sub

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return mItemsKey.Count
            End Get
        End Property


        ''' <summary>
        ''' Empties both stores and raises ItemsCleared. DataBind calls this and clears the base
        ''' rows separately.
        ''' </summary>
        Public Overloads Sub Clear()
            mItemsKey.Clear()
            mItemsIndex.Clear()
            RaiseEvent ItemsCleared()
        End Sub

    End Class


    ''' <summary>
    ''' A ListViewItem carrying a string Key, which is used to find the row belonging to a source
    ''' object.
    ''' </summary>
    Public Class DataItem
        Inherits ListViewItem

        Private mKey As String

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' The item's Text counts as the first cell, so ItemCount - 1 empty sub-items are added.
        ''' For example, ItemCount 4 adds three, for four cells in all.
        ''' </summary>
        Public Sub New(ByVal Key As String, ByVal ItemCount As Integer)
            mKey = Key
            For x As Integer = 1 To ItemCount - 1
                Me.SubItems.Add("")
            Next
        End Sub

        Public Property Key() As String
            Get
                Return mKey
            End Get
            Set(ByVal Value As String)
                mKey = Value
            End Set
        End Property

    End Class

#End Region

End Class
