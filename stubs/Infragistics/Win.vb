' Stands in for the Infragistics.Win pieces the forms use: the shared enums, Appearance (font
' name and horizontal alignment of a label) and value lists, which map stored IDs to shown names.
Namespace Infragistics.Win

    Public Enum DefaultableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum EmbeddableElementDisplayStyle
        [Default]
        OfficeXP
        StandardPlus
    End Enum

    Public Enum HAlign
        [Default]
        Center
    End Enum

    ''' <summary>
    ''' Display settings a label takes over when it is given them.
    ''' </summary>
    Public Class Appearance
        Private mFontData As New FontData

        Public ReadOnly Property FontData() As FontData
            Get
                Return mFontData
            End Get
        End Property

        Public Property TextHAlign As HAlign
    End Class

    Public Class FontData
        Public Property Name As String
    End Class

    ''' <summary>
    ''' The layout's value lists by key.
    ''' </summary>
    Public Class ValueListsCollection
        Private mLists As New ArrayList

        Public Function Add(ByVal key As String) As ValueList
            Dim list As New ValueList(key)
            mLists.Add(list)
            Return list
        End Function

        Default Public ReadOnly Property Item(ByVal key As String) As ValueList
            Get
                Dim list As ValueList = Find(key)
                If list Is Nothing Then Throw New ArgumentException("No value list has the key '" & key & "'.")
                Return list
            End Get
        End Property

        Friend Function Find(ByVal key As String) As ValueList
            For Each list As ValueList In mLists
                If String.Compare(list.Key, key, True) = 0 Then Return list
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Gives this collection a copy of every list of another, for a cloned layout.
        ''' </summary>
        Friend Sub CopyFrom(ByVal other As ValueListsCollection)
            For Each list As ValueList In other.mLists
                Dim copy As ValueList = Add(list.Key)
                For Each li As ValueListItem In list.ValueListItems.Items
                    copy.ValueListItems.Add(li.DataValue, li.DisplayText)
                Next
            Next
        End Sub
    End Class

    Public Class ValueList
        Friend ReadOnly Key As String
        Private mItems As New ValueListItemsCollection

        Friend Sub New(ByVal key As String)
            Me.Key = key
        End Sub

        Public ReadOnly Property ValueListItems() As ValueListItemsCollection
            Get
                Return mItems
            End Get
        End Property
    End Class

    Public Class ValueListItemsCollection
        Friend ReadOnly Items As New ArrayList

        Public Function Add(ByVal dataValue As Object, ByVal displayText As String) As ValueListItem
            Dim li As New ValueListItem(dataValue, displayText)
            Items.Add(li)
            Return li
        End Function

        ''' <summary>
        ''' The entry that stores this value, or Nothing.
        ''' </summary>
        Friend Function FindValue(ByVal value As Object) As ValueListItem
            For Each li As ValueListItem In Items
                If Object.Equals(li.DataValue, value) OrElse (li.DataValue IsNot Nothing AndAlso value IsNot Nothing AndAlso li.DataValue.ToString() = value.ToString()) Then Return li
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The entry that shows this text, or Nothing.
        ''' </summary>
        Friend Function FindText(ByVal text As String) As ValueListItem
            For Each li As ValueListItem In Items
                If li.DisplayText = text Then Return li
            Next
            Return Nothing
        End Function
    End Class

    Public Class ValueListItem
        Friend ReadOnly DataValue As Object
        Friend ReadOnly DisplayText As String

        Friend Sub New(ByVal dataValue As Object, ByVal displayText As String)
            Me.DataValue = dataValue
            Me.DisplayText = displayText
        End Sub
    End Class

End Namespace
