' Stands in for the Infragistics UltraCombo: a drop-down list over a data source that shows the
' DisplayMember of each item and gives the ValueMember of the picked one as Value. Its
' DisplayLayout holds the data source's columns in property order, read through SelectedRow.
Namespace Infragistics.Win.UltraWinGrid

    Public Class UltraCombo
        Inherits Control
        Implements ISupportInitialize

        Private WithEvents mCombo As New ComboBox
        Private mLayout As New UltraGridLayout(Nothing)
        Private mDataSource As Object
        Private mItems As New ArrayList
        Private mIndex As Integer = -1
        Private mErasing As Boolean

        ''' <summary>
        ''' Raised after Value changes, and only then.
        ''' </summary>
        Public Event ValueChanged As EventHandler

        Public Sub New()
            mCombo.Dock = DockStyle.Fill
            Controls.Add(mCombo)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property DisplayMember As String = ""
        Public Property ValueMember As String = ""
        Public Property CharacterCasing As CharacterCasing
        Public Property DisplayStyle As EmbeddableElementDisplayStyle

        Public ReadOnly Property DisplayLayout() As UltraGridLayout
            Get
                Return mLayout
            End Get
        End Property

        ''' <summary>
        ''' Lists the items by DisplayMember and makes band 0's columns the item type's properties;
        ''' nothing is left selected.
        ''' </summary>
        Public Property DataSource() As Object
            Get
                Return mDataSource
            End Get
            Set(ByVal value As Object)
                mDataSource = value
                Dim list As IList = ListOf(value)
                mLayout.Bands(0).Bind(ItemProperties(list), False)
                mItems.Clear()
                mCombo.Items.Clear()
                If list IsNot Nothing Then
                    For Each item As Object In list
                        mItems.Add(item)
                        mCombo.Items.Add(CStr(MemberOf(item, DisplayMember)))
                    Next
                End If
                mCombo.SelectedIndex = -1
                mCombo.Text = ""
                Sync()
            End Set
        End Property

        Public Overrides Property Text() As String
            Get
                Return mCombo.Text
            End Get
            Set(ByVal value As String)
                mCombo.SelectedIndex = If(String.IsNullOrEmpty(value), -1, mCombo.FindStringExact(value))
                mCombo.Text = value
                Sync()
            End Set
        End Property

        ''' <summary>
        ''' The ValueMember of the selected item, or Nothing when none is selected. Setting it selects
        ''' the item with that value (none if no item has it).
        ''' </summary>
        Public Property Value() As Object
            Get
                If mIndex < 0 Then Return Nothing
                Return MemberOf(mItems(mIndex), ValueMember)
            End Get
            Set(ByVal value As Object)
                Dim found As Integer = -1
                For i As Integer = 0 To mItems.Count - 1
                    If Object.Equals(MemberOf(mItems(i), ValueMember), value) Then
                        found = i
                        Exit For
                    End If
                Next
                mCombo.SelectedIndex = found
                If found < 0 Then mCombo.Text = ""
                Sync()
            End Set
        End Property

        Public ReadOnly Property SelectedRow() As UltraGridRow
            Get
                If mIndex < 0 Then Return Nothing
                Return New UltraGridRow(Nothing, mLayout.Bands(0), mItems(mIndex))
            End Get
        End Property

        Public Shadows Function Focus() As Boolean
            Return mCombo.Focus()
        End Function

        Private Shared Function MemberOf(ByVal item As Object, ByVal member As String) As Object
            If String.IsNullOrEmpty(member) OrElse item Is Nothing Then Return item
            Return TypeDescriptor.GetProperties(item)(member).GetValue(item)
        End Function

        ''' <summary>
        ''' Selects the item whose name the text is (none otherwise) and raises ValueChanged when that
        ''' changes Value.
        ''' </summary>
        Private Sub Sync()
            Dim i As Integer = mCombo.SelectedIndex
            If i < 0 OrElse mCombo.Text <> CStr(mCombo.Items(i)) Then i = If(mCombo.Text = "", -1, mCombo.FindStringExact(mCombo.Text))
            Dim old As Object = Value
            mIndex = i
            If Not Object.Equals(old, Value) Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub mCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mCombo.SelectedIndexChanged
            Sync()
        End Sub

        ''' <summary>
        ''' Typed text completes to the first name that starts with it (not while erasing).
        ''' </summary>
        Private Sub mCombo_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mCombo.TextChanged
            Dim typed As String = mCombo.Text
            If mCombo.Focused AndAlso Not mErasing AndAlso typed <> "" AndAlso mCombo.FindStringExact(typed) < 0 Then
                Dim i As Integer = mCombo.FindString(typed)
                If i >= 0 Then
                    mCombo.SelectedIndex = i
                    mCombo.Text = CStr(mCombo.Items(i))
                    mCombo.Select(typed.Length, mCombo.Text.Length - typed.Length)
                End If
            End If
            Sync()
        End Sub

        Private Sub mCombo_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles mCombo.KeyDown
            mErasing = e.KeyCode = Keys.Back OrElse e.KeyCode = Keys.Delete
        End Sub
    End Class

End Namespace
