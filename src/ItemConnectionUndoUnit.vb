Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Undoes moving an item's node under a new parent (a connection, or a disconnection back to the
''' page node). The callers make the unit before the move, so the node's parent and index at
''' construction are the ones undo goes back to; redo moves it under the new parent again. Each
''' Do hands the unit back to the undo manager.
''' </summary>
Public Class ItemConnectionUndoUnit
    Implements Visio.IVBUndoUnit

    Private ReadOnly _node As TreeNode
    Private ReadOnly _tree As TreeView
    Private ReadOnly _oldParent As TreeNode
    Private ReadOnly _oldIndex As Integer
    Private ReadOnly _newParent As TreeNode
    ' Where redo puts the node back; taken on undo. Until then the node goes last.
    Private _newIndex As Integer = Integer.MaxValue
    ' True while the node sits under its old parent.
    Private _undone As Boolean

    ''' <param name="newParentNode">The parent the node is about to move under.</param>
    ''' <param name="node">The node, still under its old parent.</param>
    Public Sub New(newParentNode As TreeNode, node As TreeNode)
        _node = node
        _newParent = newParentNode
        _oldParent = node.Parent
        _oldIndex = node.Index
        _tree = If(node.TreeView, newParentNode.TreeView)
    End Sub

    Public ReadOnly Property Description As String Implements Visio.IVBUndoUnit.Description
        Get
            Return "Connect item"
        End Get
    End Property

    <CLSCompliant(False)> _
    Public Sub [Do](pMgr As Visio.IVBUndoManager) Implements Visio.IVBUndoUnit.Do
        RunOnTree(_tree, Sub()
                             If _undone Then
                                 MoveNode(_newParent, _newIndex)
                             Else
                                 _newIndex = _node.Index
                                 MoveNode(_oldParent, _oldIndex)
                             End If
                         End Sub)
        _undone = Not _undone
        If pMgr IsNot Nothing Then
            pMgr.Add(Me)
        End If
    End Sub

    ''' <summary>Puts the node under parent (the tree's roots when Nothing) at index, or last
    ''' when the parent has fewer children.</summary>
    Private Sub MoveNode(parent As TreeNode, index As Integer)
        If _node.TreeView IsNot Nothing OrElse _node.Parent IsNot Nothing Then
            _node.Remove()
        End If
        Dim siblings As TreeNodeCollection = Nothing
        If parent IsNot Nothing Then
            siblings = parent.Nodes
        ElseIf _tree IsNot Nothing Then
            siblings = _tree.Nodes
        End If
        If siblings IsNot Nothing Then
            siblings.Insert(Math.Max(0, Math.Min(index, siblings.Count)), _node)
        End If
    End Sub

    Public Sub OnNextAdd() Implements Visio.IVBUndoUnit.OnNextAdd
        ' Visio only notifies here that another unit was added after this one; nothing in the
        ' explorer depends on it.
    End Sub

    Public ReadOnly Property UnitSize As Integer Implements Visio.IVBUndoUnit.UnitSize
        Get
            Return _node.Text.Length * 2 + 48
        End Get
    End Property

    Public ReadOnly Property UnitTypeCLSID As String Implements Visio.IVBUndoUnit.UnitTypeCLSID
        Get
            Return "{0FE7C07C-3803-49C0-B1BC-1C6A04351B22}"
        End Get
    End Property

    Public ReadOnly Property UnitTypeLong As Integer Implements Visio.IVBUndoUnit.UnitTypeLong
        Get
            Return 0
        End Get
    End Property

End Class
