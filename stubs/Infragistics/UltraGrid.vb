' Stands in for the Infragistics UltraGrid: a DataGridView in virtual mode over a business
' collection. It shows band 0's visible columns of DisplayLayout, value-list names for stored IDs
' with a drop-down to pick them, an add-new row, header-click sorting and a print preview.
Namespace Infragistics.Win.UltraWinGrid

    Public Class UltraGrid
        Inherits DataGridView

        Private mLayout As UltraGridLayout
        Private mRows As RowsCollection
        Private mRegion As New ColScrollRegion
        Private mDataSource As Object
        Private mList As IList
        ''' <summary>
        ''' The list's items in display order (sorted by header clicks).
        ''' </summary>
        Private mOrder As New ArrayList
        Private mSort As New List(Of SortKey)
        Private mBeginningEdit As Boolean
        Private mFocused As Boolean

        Private Class SortKey
            Public Column As UltraGridColumn
            Public Descending As Boolean
        End Class

        Public Event InitializeLayout(ByVal sender As Object, ByVal e As InitializeLayoutEventArgs)

        Public Sub New()
            mLayout = New UltraGridLayout(Me)
            mRows = New RowsCollection(Me)
            VirtualMode = True
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
        End Sub

        Public ReadOnly Property DisplayLayout() As UltraGridLayout
            Get
                Return mLayout
            End Get
        End Property

        Public Shadows ReadOnly Property Rows() As RowsCollection
            Get
                Return mRows
            End Get
        End Property

        ''' <summary>
        ''' Rebinds as SetDataBinding does; the layout stays, so the columns it holds hidden stay hidden.
        ''' </summary>
        Public Shadows Property DataSource() As Object
            Get
                Return mDataSource
            End Get
            Set(ByVal value As Object)
                SetDataBinding(value, Nothing, True)
            End Set
        End Property

        Public ReadOnly Property ActiveRow() As UltraGridRow
            Get
                If CurrentCell Is Nothing Then Return Nothing
                Return New UltraGridRow(Me, mLayout.Bands(0), ItemAt(CurrentCell.RowIndex))
            End Get
        End Property

        Public ReadOnly Property ActiveCell() As UltraGridCell
            Get
                If CurrentCell Is Nothing Then Return Nothing
                Return ActiveRow.Cells(ColumnAt(CurrentCell.ColumnIndex))
            End Get
        End Property

        Public Function GetActiveColScrollRegion(ByVal initializeMetrics As Boolean) As ColScrollRegion
            Return mRegion
        End Function

        Public Function PerformAction(ByVal actionCode As UltraGridAction, ByVal shift As Boolean, ByVal control As Boolean) As Boolean
            If actionCode = UltraGridAction.EnterEditMode AndAlso CurrentCell IsNot Nothing Then Return BeginEdit(True)
            Return False
        End Function

        ''' <summary>
        ''' Binds band 0 to the list: its columns become the item type's properties (see
        ''' UltraGridBand.Bind), InitializeLayout is raised, then the rows are shown.
        ''' </summary>
        Public Sub SetDataBinding(ByVal dataSource As Object, ByVal dataMember As String, ByVal hideNewColumns As Boolean)
            If TypeOf mList Is IBindingList Then RemoveHandler CType(mList, IBindingList).ListChanged, AddressOf List_Changed
            mDataSource = dataSource
            mList = ListOf(dataSource)
            mSort.Clear()
            mLayout.Bands(0).Bind(ItemProperties(mList), hideNewColumns)
            If TypeOf mList Is IBindingList Then AddHandler CType(mList, IBindingList).ListChanged, AddressOf List_Changed
            RaiseEvent InitializeLayout(Me, New InitializeLayoutEventArgs(mLayout))
            RebuildView()
        End Sub

        ''' <summary>
        ''' Shows a modal preview of the data rows as the given layout lays them out: its visible
        ''' columns, value-list names and formats, and column headers only if its band shows them.
        ''' </summary>
        Public Sub PrintPreview(ByVal layout As UltraGridLayout)
            Dim band As UltraGridBand = layout.Bands(0)
            Dim cols As List(Of UltraGridColumn) = ShownColumns(band)
            Dim items As Object() = mOrder.ToArray()
            Dim nextRow As Integer = 0
            If Printing.PrinterSettings.InstalledPrinters.Count = 0 Then
                PreviewPages(band, cols, items)
                Return
            End If
            Using doc As New Printing.PrintDocument
                AddHandler doc.BeginPrint, Sub(s, e) nextRow = 0
                AddHandler doc.PrintPage, Sub(s, e) nextRow = PrintPage(e, band, cols, items, nextRow)
                Using dlg As New PrintPreviewDialog
                    dlg.Document = doc
                    dlg.ShowDialog(FindForm())
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' With no printer installed the standard preview cannot lay out pages, so the same pages are
        ''' drawn on letter-size images (one-inch margins) and shown in a modal window.
        ''' </summary>
        Private Sub PreviewPages(ByVal band As UltraGridBand, ByVal cols As List(Of UltraGridColumn), ByVal items As Object())
            Using dlg As New Form, pages As New FlowLayoutPanel
                dlg.Text = "Print Preview"
                dlg.Size = New Size(900, 700)
                pages.Dock = DockStyle.Fill
                pages.AutoScroll = True
                pages.FlowDirection = FlowDirection.TopDown
                pages.WrapContents = False
                dlg.Controls.Add(pages)
                Dim first As Integer = 0
                Dim more As Boolean
                Do
                    Dim page As New Bitmap(850, 1100)
                    Using g As Graphics = Graphics.FromImage(page)
                        g.Clear(Color.White)
                        Dim e As New Printing.PrintPageEventArgs(g, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 850, 1100), Nothing)
                        first = PrintPage(e, band, cols, items, first)
                        more = e.HasMorePages
                    End Using
                    pages.Controls.Add(New PictureBox With {.Image = page, .Size = page.Size, .BorderStyle = BorderStyle.FixedSingle})
                Loop While more
                dlg.ShowDialog(FindForm())
            End Using
        End Sub

        Private Function PrintPage(ByVal e As Printing.PrintPageEventArgs, ByVal band As UltraGridBand, ByVal cols As List(Of UltraGridColumn), ByVal items As Object(), ByVal first As Integer) As Integer
            Dim area As Rectangle = e.MarginBounds
            Dim h As Integer = CInt(Font.GetHeight(e.Graphics)) + 4
            Dim y As Integer = area.Top
            If band.ColHeadersVisible Then
                PrintLine(e.Graphics, cols, area, y, h, Nothing)
                y += h
            End If
            Dim i As Integer = first
            Do While i < items.Length AndAlso (y + h <= area.Bottom OrElse i = first)
                PrintLine(e.Graphics, cols, area, y, h, items(i))
                y += h
                i += 1
            Loop
            e.HasMorePages = i < items.Length
            Return i
        End Function

        ''' <summary>
        ''' One line of the preview: the item's cells (or the captions when item is Nothing), the
        ''' columns sharing the page width in proportion to their widths.
        ''' </summary>
        Private Sub PrintLine(ByVal g As Graphics, ByVal cols As List(Of UltraGridColumn), ByVal area As Rectangle, ByVal y As Integer, ByVal h As Integer, ByVal item As Object)
            Dim total As Integer = 0
            For Each c As UltraGridColumn In cols
                total += WidthOf(c)
            Next
            Dim x As Single = area.Left
            For Each c As UltraGridColumn In cols
                Dim w As Single = CSng(area.Width * WidthOf(c) / total)
                Dim text As String = If(item Is Nothing, c.Header.Caption, c.GetText(c.GetValue(item)))
                g.DrawString(text, Font, Brushes.Black, New RectangleF(x + 2, y + 2, w - 4, h - 2))
                g.DrawRectangle(Pens.Gray, x, y, w, h)
                x += w
            Next
        End Sub

        Private Shared Function WidthOf(ByVal c As UltraGridColumn) As Integer
            If c.Width > 0 Then Return c.Width
            Return 100
        End Function

        ''' <summary>
        ''' The band's columns that show: not hidden and, once bound, backed by a property; in
        ''' VisiblePosition order.
        ''' </summary>
        Private Function ShownColumns(ByVal band As UltraGridBand) As List(Of UltraGridColumn)
            Dim cols As New List(Of UltraGridColumn)
            For i As Integer = 0 To band.Columns.Count - 1
                Dim c As UltraGridColumn = band.Columns(i)
                If Not c.Hidden AndAlso (mList Is Nothing OrElse c.Descriptor IsNot Nothing) Then cols.Add(c)
            Next
            cols.Sort(Function(a, b) a.Header.VisiblePosition.CompareTo(b.Header.VisiblePosition))
            Return cols
        End Function

        ''' <summary>
        ''' Rebuilds the view's columns from band 0 (a value-list column gets the drop-down cell;
        ''' a read-only property gives a read-only column), then the rows.
        ''' </summary>
        Friend Sub RebuildView()
            If IsCurrentCellInEditMode Then CancelEdit()
            Columns.Clear()
            Dim band As UltraGridBand = mLayout.Bands(0)
            For Each c As UltraGridColumn In ShownColumns(band)
                Dim dc As New DataGridViewColumn(If(c.ValueList IsNot Nothing, New ValueListCell, New TextCell))
                dc.Tag = c
                dc.HeaderText = c.Header.Caption
                dc.SortMode = DataGridViewColumnSortMode.Programmatic
                dc.ReadOnly = c.Descriptor IsNot Nothing AndAlso c.Descriptor.IsReadOnly
                If mLayout.AutoFitColumns Then
                    dc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    dc.FillWeight = WidthOf(c)
                Else
                    dc.Width = WidthOf(c)
                End If
                Columns.Add(dc)
            Next
            ColumnHeadersVisible = band.ColHeadersVisible
            RefreshRows()
        End Sub

        ''' <summary>
        ''' Re-reads the list into display order, sorted by the header-click sort (a stable sort),
        ''' and sets the row count: the items plus the add-row.
        ''' </summary>
        Friend Sub RefreshRows()
            mOrder.Clear()
            If mList IsNot Nothing Then
                Dim items As New ArrayList(mList)
                Dim index(items.Count - 1) As Integer
                For i As Integer = 0 To index.Length - 1
                    index(i) = i
                Next
                Array.Sort(index, Function(a, b) CompareItems(items(a), items(b), a, b))
                For Each i As Integer In index
                    mOrder.Add(items(i))
                Next
            End If
            If ColumnCount > 0 Then RowCount = mOrder.Count + If(HasAddRow, 1, 0)
            For Each dc As DataGridViewColumn In Columns
                dc.HeaderCell.SortGlyphDirection = SortOrder.None
                For Each k As SortKey In mSort
                    If k.Column Is dc.Tag Then dc.HeaderCell.SortGlyphDirection = If(k.Descending, SortOrder.Descending, SortOrder.Ascending)
                Next
            Next
            Invalidate()
        End Sub

        Private Function CompareItems(ByVal x As Object, ByVal y As Object, ByVal xIndex As Integer, ByVal yIndex As Integer) As Integer
            For Each k As SortKey In mSort
                Dim a As Object = k.Column.GetValue(x)
                Dim b As Object = k.Column.GetValue(y)
                If k.Column.ValueList IsNot Nothing Then
                    a = k.Column.GetText(a)
                    b = k.Column.GetText(b)
                End If
                Dim r As Integer
                If a Is Nothing OrElse b Is Nothing Then
                    r = If(a Is Nothing, 0, 1) - If(b Is Nothing, 0, 1)
                ElseIf TypeOf a Is IComparable AndAlso a.GetType() Is b.GetType() Then
                    r = CType(a, IComparable).CompareTo(b)
                Else
                    r = String.Compare(a.ToString(), b.ToString())
                End If
                If k.Descending Then r = -r
                If r <> 0 Then Return r
            Next
            Return xIndex.CompareTo(yIndex)
        End Function

        ''' <summary>
        ''' An add-row shows when AllowAddNew asks for one and the bound list can add.
        ''' </summary>
        Friend ReadOnly Property HasAddRow() As Boolean
            Get
                Select Case mLayout.Override.AllowAddNew
                    Case AllowAddNew.TemplateOnBottom, AllowAddNew.TemplateOnTop, AllowAddNew.FixedAddRowOnTop
                        Return TypeOf mList Is IBindingList AndAlso CType(mList, IBindingList).AllowNew
                End Select
                Return False
            End Get
        End Property

        Private ReadOnly Property TopOffset() As Integer
            Get
                If HasAddRow AndAlso mLayout.Override.AllowAddNew <> AllowAddNew.TemplateOnBottom Then Return 1
                Return 0
            End Get
        End Property

        Friend ReadOnly Property DataRowCount() As Integer
            Get
                Return mOrder.Count
            End Get
        End Property

        Friend Function DataRow(ByVal index As Integer) As UltraGridRow
            Return New UltraGridRow(Me, mLayout.Bands(0), mOrder(index))
        End Function

        ''' <summary>
        ''' The item a view row shows; Nothing for the add-row.
        ''' </summary>
        Private Function ItemAt(ByVal rowIndex As Integer) As Object
            Dim i As Integer = rowIndex - TopOffset
            If i >= 0 AndAlso i < mOrder.Count Then Return mOrder(i)
            Return Nothing
        End Function

        Private Function ViewRowOf(ByVal item As Object) As Integer
            If item Is Nothing Then Return If(TopOffset = 1, 0, mOrder.Count)
            Return mOrder.IndexOf(item) + TopOffset
        End Function

        Private Function ColumnAt(ByVal columnIndex As Integer) As UltraGridColumn
            Return CType(Columns(columnIndex).Tag, UltraGridColumn)
        End Function

        Private Function ViewColumnOf(ByVal column As UltraGridColumn) As Integer
            For Each dc As DataGridViewColumn In Columns
                If dc.Tag Is column Then Return dc.Index
            Next
            Return -1
        End Function

        Friend Function ViewCell(ByVal row As UltraGridRow, ByVal column As UltraGridColumn) As DataGridViewCell
            Dim r As Integer = ViewRowOf(row.Item)
            Dim c As Integer = ViewColumnOf(column)
            If r < 0 OrElse r >= RowCount OrElse c < 0 Then Return Nothing
            Return MyBase.Rows(r).Cells(c)
        End Function

        ''' <summary>
        ''' Makes the row's cell in the column (or in the current column) the current cell.
        ''' </summary>
        Friend Sub ActivateAt(ByVal row As UltraGridRow, ByVal column As UltraGridColumn)
            If column Is Nothing Then
                If ColumnCount = 0 Then Return
                column = ColumnAt(If(CurrentCell Is Nothing, 0, CurrentCell.ColumnIndex))
            End If
            Dim cell As DataGridViewCell = ViewCell(row, column)
            If cell IsNot Nothing Then CurrentCell = cell
        End Sub

        ''' <summary>
        ''' Under Mono, moving the focus to the cell editor, and back when the edit ends, raises Enter
        ''' on the grid again; that is not the focus entering the grid, so only the first Enter after a
        ''' Leave is passed on.
        ''' </summary>
        Public Overrides Function BeginEdit(ByVal selectAll As Boolean) As Boolean
            mBeginningEdit = True
            Try
                Return MyBase.BeginEdit(selectAll)
            Finally
                mBeginningEdit = False
            End Try
        End Function

        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            If Not mBeginningEdit AndAlso Not mFocused Then MyBase.OnEnter(e)
            mFocused = True
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            mFocused = False
            MyBase.OnLeave(e)
        End Sub

        Protected Overrides Sub OnCellValueNeeded(ByVal e As DataGridViewCellValueEventArgs)
            e.Value = ColumnAt(e.ColumnIndex).GetValue(ItemAt(e.RowIndex))
            MyBase.OnCellValueNeeded(e)
        End Sub

        Protected Overrides Sub OnCellFormatting(ByVal e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                e.Value = ColumnAt(e.ColumnIndex).GetText(e.Value)
                e.FormattingApplied = True
            End If
            MyBase.OnCellFormatting(e)
        End Sub

        ''' <summary>
        ''' Writes an edit to the item. A first entry in the add-row adds an item to the list, and the
        ''' cell the user moved to follows it to the new row. The rows are re-read after the edit ends,
        ''' since one property can change others.
        ''' </summary>
        Protected Overrides Sub OnCellValuePushed(ByVal e As DataGridViewCellValueEventArgs)
            MyBase.OnCellValuePushed(e)
            Dim column As UltraGridColumn = ColumnAt(e.ColumnIndex)
            Dim item As Object = ItemAt(e.RowIndex)
            Dim added As Boolean = False
            Try
                Dim value As Object = column.Parse(e.Value)
                If item Is Nothing Then
                    If value Is Nothing OrElse "".Equals(value) Then Return
                    item = CType(mList, IBindingList).AddNew()
                    added = True
                End If
                column.Descriptor.SetValue(item, value)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Data Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Later(Sub()
                      RefreshRows()
                      If added Then ActivateAt(New UltraGridRow(Me, mLayout.Bands(0), item), Nothing)
                  End Sub)
        End Sub

        ''' <summary>
        ''' Header clicks sort as HeaderClickAction says: SortSingle sorts by the clicked column,
        ''' SortMulti too, and with Shift adds it to the sort; clicking a sorted column reverses it.
        ''' </summary>
        Protected Overrides Sub OnColumnHeaderMouseClick(ByVal e As DataGridViewCellMouseEventArgs)
            MyBase.OnColumnHeaderMouseClick(e)
            Dim action As HeaderClickAction = mLayout.Override.HeaderClickAction
            If action <> HeaderClickAction.SortSingle AndAlso action <> HeaderClickAction.SortMulti Then Return
            Dim column As UltraGridColumn = ColumnAt(e.ColumnIndex)
            Dim found As SortKey = mSort.Find(Function(k) k.Column Is column)
            If action = HeaderClickAction.SortMulti AndAlso (ModifierKeys And Keys.Shift) = Keys.Shift Then
                If found Is Nothing Then
                    mSort.Add(New SortKey With {.Column = column})
                Else
                    found.Descending = Not found.Descending
                End If
            Else
                Dim descending As Boolean = found IsNot Nothing AndAlso Not found.Descending
                mSort.Clear()
                mSort.Add(New SortKey With {.Column = column, .Descending = descending})
            End If
            EndEdit()
            RefreshRows()
        End Sub

        Private Sub List_Changed(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            Later(AddressOf RefreshRows)
        End Sub

        ''' <summary>
        ''' Runs the action once the current event is over (at once while the grid has no window).
        ''' </summary>
        Private Sub Later(ByVal action As MethodInvoker)
            If IsHandleCreated Then
                BeginInvoke(action)
            Else
                action()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A grid cell; the grid formats its text and reads edits back.
    ''' </summary>
    Friend Class TextCell
        Inherits DataGridViewTextBoxCell

        ''' <summary>
        ''' Hands the edited text to the grid as it is; UltraGridColumn.Parse reads it.
        ''' </summary>
        Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As TypeConverter, ByVal valueTypeConverter As TypeConverter) As Object
            Return formattedValue
        End Function
    End Class

    ''' <summary>
    ''' A cell of a value-list column: it shows names (through the grid's formatting) and edits with a
    ''' drop-down of the list's names.
    ''' </summary>
    Friend Class ValueListCell
        Inherits TextCell

        Public Overrides ReadOnly Property EditType() As Type
            Get
                Return GetType(ValueListEditor)
            End Get
        End Property

        Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
            Dim editor As ValueListEditor = CType(DataGridView.EditingControl, ValueListEditor)
            editor.EditingControlDataGridView = DataGridView
            editor.EditingControlRowIndex = rowIndex
            editor.Font = dataGridViewCellStyle.Font
            editor.Items.Clear()
            For Each li As ValueListItem In CType(OwningColumn.Tag, UltraGridColumn).ValueList.ValueListItems.Items
                editor.Items.Add(li.DisplayText)
            Next
            editor.SelectedIndex = editor.Items.IndexOf(initialFormattedValue)
            editor.EditingControlValueChanged = False
        End Sub
    End Class

    ''' <summary>
    ''' The drop-down editor of a value-list cell; only the list's names can be picked.
    ''' </summary>
    Friend Class ValueListEditor
        Inherits ComboBox
        Implements IDataGridViewEditingControl

        Public Sub New()
            DropDownStyle = ComboBoxStyle.DropDownList
        End Sub

        Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
        Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
        Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged

        Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
            Get
                Return Text
            End Get
            Set(ByVal value As Object)
                SelectedIndex = Items.IndexOf(value)
            End Set
        End Property

        Public ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
            Get
                Return Cursors.Default
            End Get
        End Property

        Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
            Get
                Return False
            End Get
        End Property

        Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
            Font = dataGridViewCellStyle.Font
        End Sub

        Public Function EditingControlWantsInputKey(ByVal keyData As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
            Select Case keyData And Keys.KeyCode
                Case Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.F4
                    Return True
            End Select
            Return Not dataGridViewWantsInputKey
        End Function

        Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
            Return Text
        End Function

        Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            EditingControlValueChanged = True
            If EditingControlDataGridView IsNot Nothing Then EditingControlDataGridView.NotifyCurrentCellDirty(True)
        End Sub
    End Class

End Namespace
