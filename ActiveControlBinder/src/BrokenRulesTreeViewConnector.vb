Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Shows a property that returns nested ArrayLists of broken rules as a TreeView. Data moves only
''' from the property to the control.
''' </summary>
Public Class BrokenRulesTreeViewConnector
    Inherits ConnectorBase

    Private mTreeView As TreeView
    ''' <summary>
    ''' When True, every node is expanded after each rebuild.
    ''' </summary>
    Private mExpandAll As Boolean = True
    Private disposed As Boolean = False

    Sub New(ByVal PropertyOwner As Object, ByVal PropertyName As String, ByVal Control As TreeView, Optional ByVal ExpandAll As Boolean = True)
        MyBase.New(PropertyOwner, PropertyName, Control)
        mTreeView = Control
        mExpandAll = ExpandAll
        PropertyToControl()
    End Sub

    Protected Friend Overrides Sub PropertyToControl()
        ' mInEvent stops a rebuild that is triggered while another rebuild is running.
        If mInEvent Then
            Return
        End If
        mInEvent = True
        Try
            FillTreeView()
        Finally
            mInEvent = False
        End Try
    End Sub

    ''' <summary>
    ''' The event's value is ignored and the whole tree is rebuilt from the property, so any event
    ''' received while enabled refreshes it.
    ''' </summary>
    Protected Friend Overrides Sub EventToControl(ByVal Evt As Observer.ObserverEvent)
        If Not mEnabled Then
            Return
        End If

        If mInEvent Then
            Return
        End If

        mInEvent = True
        Try
            FillTreeView()
        Finally
            mInEvent = False
        End Try
    End Sub

    Protected Friend Overrides Sub ControlToProperty()
        'Functionality not available on this type of control
    End Sub

    Protected Friend Overrides Sub SelectControl()
        'Functionality not available on this type of control
    End Sub

    Private Sub FillTreeView()
        ' The late-bound result is assigned to an ArrayList, so the property must return one.
        Dim lst As ArrayList = CallByName(mPropertyOwner, mPropertyName, CallType.Get)

        ' The tree is rebuilt from scratch each time, so any expansion or selection the user made
        ' is lost.
        mTreeView.Nodes.Clear()

        ProcessTree(lst, mTreeView.Nodes)

        If mTreeView.Nodes.Count > 0 Then
            If mExpandAll Then
                mTreeView.ExpandAll()
            End If
            ' After a rebuild that produces nodes, the first root node is selected and scrolled
            ' into view. An empty list leaves the tree blank.
            mTreeView.SelectedNode = mTreeView.Nodes(0)
            mTreeView.SelectedNode.EnsureVisible()
        End If
    End Sub

    Public Delegate Function AddNewNodeDelegate(ByVal ParentNodes As TreeNodeCollection, ByVal Text As String) As TreeNode

    ''' <summary>
    ''' Target of the delegate that AddNewNode uses when it has to marshal onto the tree's thread.
    ''' </summary>
    Public Function ThreadSafeAddNewNode(ByVal ParentNodes As TreeNodeCollection, ByVal Text As String) As TreeNode
        Return ParentNodes.Add(Text)
    End Function

    Private Function AddNewNode(ByVal ParentNodes As TreeNodeCollection, ByVal Text As String) As TreeNode
        ' When called from another thread, the add runs through Invoke on the tree's thread and
        ' its node is returned. Otherwise the node is added directly.
        If mTreeView.InvokeRequired Then
            Return mTreeView.Invoke(New AddNewNodeDelegate(AddressOf Me.ThreadSafeAddNewNode), ParentNodes, Text)
        Else
            Return ParentNodes.Add(Text)
        End If
    End Function

    ''' <summary>
    ''' Each list is either [text, children] or [text, messages, children], where children is an
    ''' ArrayList of such lists. A list of any other length adds nothing.
    ''' </summary>
    Private Sub ProcessTree(ByVal List As ArrayList, ByVal ParentNodes As TreeNodeCollection)
        Dim NewNode As TreeNode

        Select Case List.Count

            Case 2
                NewNode = AddNewNode(ParentNodes, List(0).ToString)

                Dim LeafList As ArrayList
                For Each LeafList In CType(List(1), ArrayList)
                    ProcessTree(LeafList, NewNode.Nodes)
                Next

            ' For example, {"Order", {"Name is required"}, {}} gives a node "Order" with one red
            ' child "Name is required". Messages are added before any child subtrees.
            Case 3
                NewNode = AddNewNode(ParentNodes, List(0).ToString)
                Dim Message As String
                For Each Message In CType(List(1), ArrayList)
                    Dim Leaf As TreeNode = AddNewNode(NewNode.Nodes, Message)
                    ' Red separates rule messages from the nodes that carry names.
                    Leaf.ForeColor = Color.Red
                    Leaf = Nothing
                Next
                Dim LeafList As ArrayList
                For Each LeafList In CType(List(2), ArrayList)
                    ProcessTree(LeafList, NewNode.Nodes)
                Next
            Case Else 'Nothing to do
        End Select
    End Sub

    'Dispose
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            Try
                If disposing Then
                    'Dispose managed resources here
                End If
                disposed = True
            Finally
                ' The base Dispose runs even if the code above throws, and it clears the owner
                ' reference.
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
End Class
