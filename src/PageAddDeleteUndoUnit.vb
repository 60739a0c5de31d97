Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Undoes the explorer side of a page add or delete. An added page node is removed on undo; a
''' deleted one is put back under its parent at its old index. Each Do flips the state and hands
''' the unit back to the undo manager, so redo repeats the original change.
''' </summary>
Public Class PageAddDeleteUndoUnit
    Implements Visio.IVBUndoUnit

    Private ReadOnly _pageNode As TreeNode
    Private ReadOnly _added As Boolean
    Private ReadOnly _tree As TreeView
    Private ReadOnly _parentNode As TreeNode
    Private ReadOnly _index As Integer
    ' True while the page node sits in the tree.
    Private _nodeInTree As Boolean

    ''' <param name="pageNode">The page node, still in the tree.</param>
    ''' <param name="added">True when the node was just added; False when it is about to be
    ''' deleted.</param>
    Public Sub New(pageNode As TreeNode, added As Boolean)
        _pageNode = pageNode
        _added = added
        _tree = pageNode.TreeView
        _parentNode = pageNode.Parent
        _index = pageNode.Index
        ' A node about to be deleted is out of the tree by the time Visio calls Do.
        _nodeInTree = added
    End Sub

    Public Overridable ReadOnly Property Description As String Implements Visio.IVBUndoUnit.Description
        Get
            Return If(_added, "Add page", "Delete page")
        End Get
    End Property

    <CLSCompliant(False)> _
    Public Sub [Do](pMgr As Visio.IVBUndoManager) Implements Visio.IVBUndoUnit.Do
        RunOnTree(_tree, Sub()
                             If _nodeInTree Then
                                 If _pageNode.TreeView IsNot Nothing Then _pageNode.Remove()
                             ElseIf _pageNode.TreeView Is Nothing Then
                                 Dim siblings As TreeNodeCollection = If(_parentNode IsNot Nothing, _parentNode.Nodes, _tree.Nodes)
                                 siblings.Insert(Math.Min(_index, siblings.Count), _pageNode)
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
            Return _pageNode.Text.Length * 2 + 32
        End Get
    End Property

    Public Overridable ReadOnly Property UnitTypeCLSID As String Implements Visio.IVBUndoUnit.UnitTypeCLSID
        Get
            Return "{DF825354-EC9F-4F8A-A6D2-0DAF85F5CF21}"
        End Get
    End Property

    Public ReadOnly Property UnitTypeLong As Integer Implements Visio.IVBUndoUnit.UnitTypeLong
        Get
            Return 0
        End Get
    End Property

End Class
