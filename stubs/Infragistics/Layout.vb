' Stands in for the Infragistics grid layout (Infragistics.Win.UltraWinGrid): the layout, its
' overrides, bands, columns and headers, the InitializeLayout arguments, the scroll region and the
' grid enums. They hold the designer's and the code's settings; UltraGrid and UltraCombo read them.
Namespace Infragistics.Win.UltraWinGrid

    Public Enum AllowAddNew
        [Default]
        TemplateOnBottom
        TemplateOnTop
        FixedAddRowOnTop
    End Enum

    Public Enum ViewStyle
        [Default]
        SingleBand
    End Enum

    Public Enum ColumnStyle
        [Default]
        DropDownValidate
        Button
    End Enum

    Public Enum RowSizing
        [Default]
        AutoFixed
        AutoFree
    End Enum

    Public Enum HeaderClickAction
        [Default]
        SortSingle
        SortMulti
    End Enum

    Public Enum UltraGridAction
        EnterEditMode
    End Enum

    ''' <summary>
    ''' A grid's or combo's settings: bands, overrides and value lists.
    ''' </summary>
    Public Class UltraGridLayout
        Private mGrid As UltraGrid
        Private mBands As BandsCollection
        Private mOverride As New UltraGridOverride
        Private mValueLists As New ValueListsCollection

        Friend Sub New(ByVal grid As UltraGrid)
            mGrid = grid
            mBands = New BandsCollection(Me)
        End Sub

        Public Property AutoFitColumns As Boolean
        Public Property ViewStyle As ViewStyle
        Public Property MaxRowScrollRegions As Integer

        Public ReadOnly Property Bands() As BandsCollection
            Get
                Return mBands
            End Get
        End Property

        ''' <summary>
        ''' Where the designer adds its band, which becomes Bands(0).
        ''' </summary>
        Public ReadOnly Property BandsSerializer() As BandsCollection
            Get
                Return mBands
            End Get
        End Property

        Public ReadOnly Property Override() As UltraGridOverride
            Get
                Return mOverride
            End Get
        End Property

        Public ReadOnly Property ValueLists() As ValueListsCollection
            Get
                Return mValueLists
            End Get
        End Property

        ''' <summary>
        ''' An independent copy (bands, columns, overrides, value lists) that belongs to no grid, so
        ''' changing it leaves the grid on screen as it is.
        ''' </summary>
        Public Function Clone() As UltraGridLayout
            Dim copy As New UltraGridLayout(Nothing)
            copy.AutoFitColumns = AutoFitColumns
            copy.ViewStyle = ViewStyle
            copy.MaxRowScrollRegions = MaxRowScrollRegions
            copy.mOverride = mOverride.Clone()
            copy.mValueLists.CopyFrom(mValueLists)
            For i As Integer = 0 To mBands.Count - 1
                copy.mBands.Add(mBands(i).Clone(copy))
            Next
            Return copy
        End Function

        ''' <summary>
        ''' A column setting changed; the grid showing this layout redraws its columns.
        ''' </summary>
        Friend Sub Changed()
            If mGrid IsNot Nothing Then mGrid.RebuildView()
        End Sub
    End Class

    Public Class UltraGridOverride
        Public Property AllowAddNew As AllowAddNew
        Public Property RowSelectors As DefaultableBoolean
        Public Property RowSizing As RowSizing
        Public Property HeaderClickAction As HeaderClickAction

        Friend Function Clone() As UltraGridOverride
            Return CType(MemberwiseClone(), UltraGridOverride)
        End Function
    End Class

    Public Class BandsCollection
        Private mLayout As UltraGridLayout
        Private mBands As New ArrayList

        Friend Sub New(ByVal layout As UltraGridLayout)
            mLayout = layout
        End Sub

        Public Sub Add(ByVal band As UltraGridBand)
            band.mLayout = mLayout
            mBands.Add(band)
        End Sub

        ''' <summary>
        ''' A layout with no designer band gets an empty root band when band 0 is first asked for.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridBand
            Get
                If index = 0 AndAlso mBands.Count = 0 Then Add(New UltraGridBand("", -1))
                Return CType(mBands(index), UltraGridBand)
            End Get
        End Property

        Friend ReadOnly Property Count() As Integer
            Get
                Return mBands.Count
            End Get
        End Property
    End Class

    Public Class UltraGridBand
        Friend mLayout As UltraGridLayout
        Private mColumns As ColumnsCollection
        Private mHeader As New BandHeader
        Private mOverride As New UltraGridOverride

        Public Sub New(ByVal key As String, ByVal parentIndex As Integer)
            mColumns = New ColumnsCollection(Me)
        End Sub

        Public ReadOnly Property Columns() As ColumnsCollection
            Get
                Return mColumns
            End Get
        End Property

        Public Property ColHeadersVisible As Boolean = True

        Public ReadOnly Property Header() As BandHeader
            Get
                Return mHeader
            End Get
        End Property

        Public ReadOnly Property Override() As UltraGridOverride
            Get
                Return mOverride
            End Get
        End Property

        Public ReadOnly Property Layout() As UltraGridLayout
            Get
                Return mLayout
            End Get
        End Property

        ''' <summary>
        ''' The shown column with the lowest VisiblePosition; hidden columns are skipped.
        ''' </summary>
        Public Function GetFirstVisibleCol(ByVal csr As ColScrollRegion, ByVal includeNonActivateable As Boolean) As UltraGridColumn
            Dim first As UltraGridColumn = Nothing
            For i As Integer = 0 To mColumns.Count - 1
                Dim c As UltraGridColumn = mColumns(i)
                If Not c.Hidden AndAlso (first Is Nothing OrElse c.Header.VisiblePosition < first.Header.VisiblePosition) Then first = c
            Next
            Return first
        End Function

        ''' <summary>
        ''' Makes the columns those of the bound item type, in its property order. A column already in
        ''' the layout with the same key keeps all its settings; a new one is hidden when hideNew is
        ''' True. Layout columns that match no property are dropped.
        ''' </summary>
        Friend Sub Bind(ByVal props As PropertyDescriptorCollection, ByVal hideNew As Boolean)
            If props Is Nothing Then Return
            Dim nextPosition As Integer = 0
            For i As Integer = 0 To mColumns.Count - 1
                nextPosition = Math.Max(nextPosition, mColumns(i).Header.VisiblePosition + 1)
            Next
            Dim cols As New ArrayList
            For Each p As PropertyDescriptor In props
                Dim c As UltraGridColumn = mColumns.Find(p.Name)
                If c Is Nothing Then
                    c = New UltraGridColumn(p.Name, cols.Count)
                    c.Header.VisiblePosition = nextPosition
                    nextPosition += 1
                    c.mHidden = hideNew
                End If
                c.Descriptor = p
                cols.Add(c)
            Next
            mColumns.Reset(cols)
        End Sub

        Friend Function Clone(ByVal layout As UltraGridLayout) As UltraGridBand
            Dim copy As New UltraGridBand("", -1)
            copy.ColHeadersVisible = ColHeadersVisible
            copy.mHeader.Enabled = mHeader.Enabled
            copy.mOverride = mOverride.Clone()
            Dim cols As New ArrayList
            For i As Integer = 0 To mColumns.Count - 1
                cols.Add(mColumns(i).Clone(layout))
            Next
            copy.mColumns.Reset(cols)
            Return copy
        End Function

        Friend Sub Changed()
            If mLayout IsNot Nothing Then mLayout.Changed()
        End Sub
    End Class

    Public Class BandHeader
        Public Property Enabled As Boolean = True
    End Class

    Public Class ColumnsCollection
        Private mBand As UltraGridBand
        Private mColumns As New ArrayList

        Friend Sub New(ByVal band As UltraGridBand)
            mBand = band
        End Sub

        Public Sub AddRange(ByVal columns As Object())
            For Each c As UltraGridColumn In columns
                c.Band = mBand
                mColumns.Add(c)
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridColumn
            Get
                Return CType(mColumns(index), UltraGridColumn)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal key As String) As UltraGridColumn
            Get
                Dim c As UltraGridColumn = Find(key)
                If c Is Nothing Then Throw New ArgumentException("No column has the key '" & key & "'.")
                Return c
            End Get
        End Property

        Friend ReadOnly Property Count() As Integer
            Get
                Return mColumns.Count
            End Get
        End Property

        Friend Function Find(ByVal key As String) As UltraGridColumn
            For Each c As UltraGridColumn In mColumns
                If String.Compare(c.Key, key, True) = 0 Then Return c
            Next
            Return Nothing
        End Function

        Friend Sub Reset(ByVal columns As ArrayList)
            mColumns.Clear()
            AddRange(columns.ToArray())
        End Sub
    End Class

    Public Class UltraGridColumn
        Friend ReadOnly Key As String
        Friend Band As UltraGridBand
        ''' <summary>
        ''' The bound item property, once the band is bound.
        ''' </summary>
        Friend Descriptor As PropertyDescriptor
        Friend mHidden As Boolean
        Private mValueList As ValueList
        Private mHeader As ColumnHeader

        Public Sub New(ByVal key As String, ByVal index As Integer)
            Me.Key = key
            mHeader = New ColumnHeader(key)
        End Sub

        Public ReadOnly Property Header() As ColumnHeader
            Get
                Return mHeader
            End Get
        End Property

        ''' <summary>
        ''' Kept only; a bound column takes its type from the item property.
        ''' </summary>
        Public Property DataType As Type
        Public Property Style As ColumnStyle
        Public Property Width As Integer
        Public Property Format As String

        Public Property Hidden() As Boolean
            Get
                Return mHidden
            End Get
            Set(ByVal value As Boolean)
                mHidden = value
                If Band IsNot Nothing Then Band.Changed()
            End Set
        End Property

        Public Property ValueList() As ValueList
            Get
                Return mValueList
            End Get
            Set(ByVal value As ValueList)
                mValueList = value
                If Band IsNot Nothing Then Band.Changed()
            End Set
        End Property

        ''' <summary>
        ''' This column's value in one item; a getter that throws gives Nothing, so the cell is blank.
        ''' </summary>
        Friend Function GetValue(ByVal item As Object) As Object
            If Descriptor Is Nothing OrElse item Is Nothing Then Return Nothing
            Try
                Return Descriptor.GetValue(item)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The text shown for a value: the value list's name for it, else the value in Format.
        ''' </summary>
        Friend Function GetText(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then Return ""
            If mValueList IsNot Nothing Then
                Dim li As ValueListItem = mValueList.ValueListItems.FindValue(value)
                If li IsNot Nothing Then Return li.DisplayText
            End If
            If Not String.IsNullOrEmpty(Format) AndAlso TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(Format, Nothing)
            If TypeOf value Is Date Then Return CDate(value).ToShortDateString()
            Return value.ToString()
        End Function

        ''' <summary>
        ''' The value to store for text typed or picked in a cell: the value list's ID for a name,
        ''' else the text read as the property's type (a currency sign and separators are allowed).
        ''' </summary>
        Friend Function Parse(ByVal value As Object) As Object
            Dim text As String = TryCast(value, String)
            If text Is Nothing Then Return value
            If mValueList IsNot Nothing Then
                Dim li As ValueListItem = mValueList.ValueListItems.FindText(text)
                If li IsNot Nothing Then Return li.DataValue
            End If
            Dim t As Type = Descriptor.PropertyType
            If t Is GetType(String) OrElse t Is GetType(Object) Then Return text
            If text.Trim() = "" Then Return Nothing
            Dim code As TypeCode = Type.GetTypeCode(t)
            If code >= TypeCode.SByte AndAlso code <= TypeCode.Decimal Then
                Return Convert.ChangeType(Decimal.Parse(text, Globalization.NumberStyles.Any), t)
            End If
            Return Descriptor.Converter.ConvertFromString(Nothing, Globalization.CultureInfo.CurrentCulture, text)
        End Function

        Friend Function Clone(ByVal layout As UltraGridLayout) As UltraGridColumn
            Dim copy As New UltraGridColumn(Key, 0)
            copy.mHeader = mHeader.Clone()
            copy.DataType = DataType
            copy.Style = Style
            copy.Width = Width
            copy.Format = Format
            copy.mHidden = mHidden
            copy.Descriptor = Descriptor
            If mValueList IsNot Nothing Then
                copy.mValueList = layout.ValueLists.Find(mValueList.Key)
                If copy.mValueList Is Nothing Then copy.mValueList = mValueList
            End If
            Return copy
        End Function
    End Class

    Public Class ColumnHeader
        Private mKey As String
        Private mCaption As String

        Friend Sub New(ByVal key As String)
            mKey = key
        End Sub

        ''' <summary>
        ''' The header text; the column key until one is set.
        ''' </summary>
        Public Property Caption() As String
            Get
                If mCaption Is Nothing Then Return mKey
                Return mCaption
            End Get
            Set(ByVal value As String)
                mCaption = value
            End Set
        End Property

        Public Property VisiblePosition As Integer
        Public Property Enabled As Boolean = True

        Friend Function Clone() As ColumnHeader
            Return CType(MemberwiseClone(), ColumnHeader)
        End Function
    End Class

    ''' <summary>
    ''' The grid's column scroll region; only passed back to GetFirstVisibleCol.
    ''' </summary>
    Public Class ColScrollRegion
        Friend Sub New()
        End Sub
    End Class

    Public Class InitializeLayoutEventArgs
        Inherits EventArgs

        Private mLayout As UltraGridLayout

        Friend Sub New(ByVal layout As UltraGridLayout)
            mLayout = layout
        End Sub

        Public ReadOnly Property Layout() As UltraGridLayout
            Get
                Return mLayout
            End Get
        End Property
    End Class

End Namespace
