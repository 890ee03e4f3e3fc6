' Stands in for the Infragistics grid rows and cells (Infragistics.Win.UltraWinGrid): the data
' rows of a grid or the selected row of a combo, and the cells read and activated through them.
Namespace Infragistics.Win.UltraWinGrid

    ''' <summary>
    ''' A grid's data rows in display order; the add-row is apart, as TemplateAddRow.
    ''' </summary>
    Public Class RowsCollection
        Private mGrid As UltraGrid

        Friend Sub New(ByVal grid As UltraGrid)
            mGrid = grid
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mGrid.DataRowCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridRow
            Get
                Return mGrid.DataRow(index)
            End Get
        End Property

        ''' <summary>
        ''' The add-new row, or Nothing when the grid shows none.
        ''' </summary>
        Public ReadOnly Property TemplateAddRow() As UltraGridRow
            Get
                If Not mGrid.HasAddRow Then Return Nothing
                Return New UltraGridRow(mGrid, mGrid.DisplayLayout.Bands(0), Nothing)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One list item (Nothing for the add-row) shown in a grid, or the row a combo has selected.
    ''' </summary>
    Public Class UltraGridRow
        Friend ReadOnly Grid As UltraGrid
        Friend ReadOnly Band As UltraGridBand
        Friend ReadOnly Item As Object

        Friend Sub New(ByVal grid As UltraGrid, ByVal band As UltraGridBand, ByVal item As Object)
            Me.Grid = grid
            Me.Band = band
            Me.Item = item
        End Sub

        Public Sub Activate()
            If Grid IsNot Nothing Then Grid.ActivateAt(Me, Nothing)
        End Sub

        ''' <summary>
        ''' The cell of the band column at this index (columns are in the item's property order).
        ''' </summary>
        Public ReadOnly Property Cells(ByVal index As Integer) As UltraGridCell
            Get
                Return New UltraGridCell(Me, Band.Columns(index))
            End Get
        End Property

        Public ReadOnly Property Cells(ByVal column As UltraGridColumn) As UltraGridCell
            Get
                Return New UltraGridCell(Me, column)
            End Get
        End Property
    End Class

    Public Class UltraGridCell
        Private mRow As UltraGridRow
        Private mColumn As UltraGridColumn

        Friend Sub New(ByVal row As UltraGridRow, ByVal column As UltraGridColumn)
            mRow = row
            mColumn = column
        End Sub

        ''' <summary>
        ''' The stored value (an ID, not its value-list name).
        ''' </summary>
        Public ReadOnly Property Value() As Object
            Get
                Return mColumn.GetValue(mRow.Item)
            End Get
        End Property

        ''' <summary>
        ''' Makes this the grid's active cell and its row the active row.
        ''' </summary>
        Public Sub Activate()
            If mRow.Grid IsNot Nothing Then mRow.Grid.ActivateAt(mRow, mColumn)
        End Sub

        Public Property Selected() As Boolean
            Get
                Dim cell As DataGridViewCell = mRow.Grid.ViewCell(mRow, mColumn)
                Return cell IsNot Nothing AndAlso cell.Selected
            End Get
            Set(ByVal value As Boolean)
                Dim cell As DataGridViewCell = mRow.Grid.ViewCell(mRow, mColumn)
                If cell IsNot Nothing Then cell.Selected = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Reads a data source as the grid and combo bind it.
    ''' </summary>
    Friend Module ListBinding
        Friend Function ListOf(ByVal dataSource As Object) As IList
            If TypeOf dataSource Is IListSource Then Return CType(dataSource, IListSource).GetList()
            Return TryCast(dataSource, IList)
        End Function

        ''' <summary>
        ''' The browsable properties of the list's item type, taken from its typed Item(Integer)
        ''' indexer so that an empty list still gives its columns; else from the first item.
        ''' </summary>
        Friend Function ItemProperties(ByVal list As IList) As PropertyDescriptorCollection
            If list Is Nothing Then Return Nothing
            If TypeOf list Is ITypedList Then Return CType(list, ITypedList).GetItemProperties(Nothing)
            Dim t As Type = list.GetType()
            Do While t IsNot Nothing
                For Each p As Reflection.PropertyInfo In t.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)
                    Dim params As Reflection.ParameterInfo() = p.GetIndexParameters()
                    If p.Name = "Item" AndAlso params.Length = 1 AndAlso params(0).ParameterType Is GetType(Integer) AndAlso p.PropertyType IsNot GetType(Object) Then
                        Return TypeDescriptor.GetProperties(p.PropertyType, New Attribute() {BrowsableAttribute.Yes})
                    End If
                Next
                t = t.BaseType
            Loop
            If list.Count > 0 AndAlso list(0) IsNot Nothing Then Return TypeDescriptor.GetProperties(list(0), New Attribute() {BrowsableAttribute.Yes})
            Return New PropertyDescriptorCollection(Nothing)
        End Function
    End Module

End Namespace
