Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Undoes the explorer side of a shape add: the shape node is removed on undo and put back under
''' the same parent at the same index on redo. Each Do flips the state and hands the unit back to
''' the undo manager.
''' </summary>
Public Class ShapeAddDeleteUndoUnit
    Implements Visio.IVBUndoUnit

    Private ReadOnly _shapeNode As TreeNode
    Private ReadOnly _tree As TreeView
    Private ReadOnly _parentNode As TreeNode
    Private ReadOnly _index As Integer
    ' True while the shape node sits in the tree.
    Private _nodeInTree As Boolean = True

    ''' <param name="shapeNode">The shape node that was just added.</param>
    Public Sub New(shapeNode As TreeNode)
        _shapeNode = shapeNode
        _tree = shapeNode.TreeView
        _parentNode = shapeNode.Parent
        _index = shapeNode.Index
    End Sub

    Public ReadOnly Property Description As String Implements Visio.IVBUndoUnit.Description
        Get
            Return "Add shape"
        End Get
    End Property

    <CLSCompliant(False)> _
    Public Sub [Do](pMgr As Visio.IVBUndoManager) Implements Visio.IVBUndoUnit.Do
        RunOnTree(_tree, Sub()
                             If _nodeInTree Then
                                 If _shapeNode.TreeView IsNot Nothing Then _shapeNode.Remove()
                             ElseIf _shapeNode.TreeView Is Nothing Then
                                 Dim siblings As TreeNodeCollection = If(_parentNode IsNot Nothing, _parentNode.Nodes, _tree.Nodes)
                                 siblings.Insert(Math.Min(_index, siblings.Count), _shapeNode)
                             End If
                         End Sub)
        _nodeInTree = Not _nodeInTree
        If pMgr IsNot Nothing Then
            pMgr.Add(Me)
        End If
    End Sub

    Public Sub OnNextAdd() Implements Visio.IVBUndoUnit.OnNextAdd
        ' Visio only notifies here that another unit was added after this one; nothing in the
        ' explorer depends on it.
    End Sub

    Public ReadOnly Property UnitSize As Integer Implements Visio.IVBUndoUnit.UnitSize
        Get
            Return _shapeNode.Text.Length * 2 + 32
        End Get
    End Property

    Public ReadOnly Property UnitTypeCLSID As String Implements Visio.IVBUndoUnit.UnitTypeCLSID
        Get
            Return "{24F7586C-1830-4B4D-AEEB-3AE9C9465F8E}"
        End Get
    End Property

    Public ReadOnly Property UnitTypeLong As Integer Implements Visio.IVBUndoUnit.UnitTypeLong
        Get
            Return 0
        End Get
    End Property

    ''' <summary>Runs the change on the tree's thread.</summary>
    Private Shared Sub RunOnTree(tree As TreeView, change As Action)
        If tree IsNot Nothing AndAlso tree.InvokeRequired Then
            tree.Invoke(change)
        Else
            change()
        End If
    End Sub

End Class
