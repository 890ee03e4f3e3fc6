''' <summary>
''' Header arrows, sub-item hit testing and message filtering for ActiveListView, done with
''' managed Windows Forms members only: headers draw their images from the list view's
''' SmallImageList, and the column under a point is found from the column widths.
''' </summary>
Friend NotInheritable Class ListViewHelper

    ''' <summary>
    ''' An 8 by 8 triangle on magenta, pointing up for ascending and down for descending.
    ''' </summary>
    Public Shared Function GetArrowBitmap(ByVal ascending As Boolean) As Image
        Dim bmp As New Bitmap(8, 8)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Magenta)
            ' Rows 1, 3, 5 and 7 pixels wide, centred on x = 3.
            For r As Integer = 0 To 3
                g.FillRectangle(Brushes.DimGray, 3 - r, IIf(ascending, 2 + r, 5 - r), 2 * r + 1, 1)
            Next
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' A list view that already has a SmallImageList of its own keeps it.
    ''' </summary>
    Public Shared Sub SetHeaderImageList(ByVal lv As System.Windows.Forms.ListView, ByVal il As System.Windows.Forms.ImageList)
        If lv.SmallImageList Is Nothing Then lv.SmallImageList = il
    End Sub

    ''' <summary>
    ''' Shows image 0 for Ascending, 1 for Descending and none for None on the column's header.
    ''' </summary>
    Public Shared Sub ShowHeaderIcon(ByVal lv As System.Windows.Forms.ListView, ByVal column As Integer, ByVal order As System.Windows.Forms.SortOrder)
        Select Case order
            Case System.Windows.Forms.SortOrder.Ascending
                lv.Columns(column).ImageIndex = 0
            Case System.Windows.Forms.SortOrder.Descending
                lv.Columns(column).ImageIndex = 1
            Case Else
                lv.Columns(column).ImageIndex = -1
        End Select
    End Sub

    ''' <summary>
    ''' Returns True so the base WndProc handles every message.
    ''' </summary>
    Public Shared Function CustomWndProc(ByVal lv As System.Windows.Forms.ListView, ByRef m As System.Windows.Forms.Message) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Index of the column under pt, counting widths from the row's left edge (which moves with
    ''' horizontal scrolling); -1 when no row or column is there.
    ''' </summary>
    Public Shared Function GetListViewSubItem(ByVal lv As System.Windows.Forms.ListView, ByVal pt As Point) As Integer
        Dim item As System.Windows.Forms.ListViewItem = lv.GetItemAt(pt.X, pt.Y)
        If item Is Nothing Then Return -1
        Dim x As Integer = item.Bounds.Left
        For n As Integer = 0 To lv.Columns.Count - 1
            x += lv.Columns(n).Width
            If pt.X < x Then Return n
        Next
        Return -1
    End Function

End Class
