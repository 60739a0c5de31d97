' Handles the search results part of the anchor bar form. Picking a result shows its product in
' the property grid and picture box, opens its Visio stencil if needed, and selects the matching
' node in the selector tree. Dragging a result stores it in _selItem for the shared drag routine,
' and pressing Enter in the match box runs the search. Two comparers order list view groups by
' header and items by one column.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Visio
Imports Visio = Microsoft.Office.Interop.Visio

Partial Public Class nicAnchorBar
    Inherits System.Windows.Forms.Form

    Private Sub lsvResults_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lsvResults.SelectedIndexChanged
        If lsvResults.SelectedItems.Count = 0 Then Exit Sub
        Dim prdct As nicProduct
        Dim tmpNode As TreeNode
        Try
            _selItem = lsvResults.SelectedItems(0)
            If TypeOf _selItem.Tag Is nicProduct Then
                prdct = CType(_selItem.Tag, nicProduct)
                If prdct.Master IsNot Nothing Then
                    ' The stencil is opened read-only and docked only when no open document
                    ' already has the stencil's name, so picking the same result again does not
                    ' open it a second time.
                    If Not (From c As Visio.Document In visioApplication.Documents
                            Where c.Name.Equals(prdct.Master.StencilName)).Any Then
                        visioApplication.Documents.OpenEx(prdct.Master.StencilFullName, Visio.VisOpenSaveArgs.visOpenRO Or Visio.VisOpenSaveArgs.visOpenDocked)
                    End If
                    With prdct.Master.Master
                        ' Only the master's first shape is changed, and only if it has a
                        ' Prop.PartNumber cell. A product index of 3 gives the formula
                        ' =INDEX(3,Prop.PartNumber.Format).
                        If .Shapes.Item(1).CellExistsU("Prop.PartNumber", VisExistsFlags.visExistsAnywhere) Then
                            .Shapes.Item(1).CellsU("Prop.PartNumber").FormulaU = "=INDEX(" & prdct.Index & ",Prop.PartNumber.Format)"
                        End If
                    End With
                End If
                prgSearch.SelectedObject = prdct
                ' The master's image is used only when the product has none. If both the product
                ' image and the master are missing, the picture box is cleared.
                If prdct.Image Is Nothing AndAlso prdct.Master IsNot Nothing Then
                    pcbResult.Image = prdct.Master.Image
                Else
                    pcbResult.Image = prdct.Image
                End If
                ' The search covers only the children of the first root node. If tmpNode is still
                ' Nothing afterwards, the tree selection stays as it was.
                findShapeNode(tvwSelector.Nodes(0).Nodes, prdct, tmpNode)
                If tmpNode IsNot Nothing Then tvwSelector.SelectedNode = tmpNode

            End If
        Catch ex As Exception
            ' Any failure is logged and swallowed, so the grid, picture and tree may be left
            ' partly updated.
            LogException(ex)
        End Try
    End Sub

    Private Class ListViewGroupSorter
        Implements IComparer
        ' Compares the groups by header      
        Private order As SortOrder

        Public Sub New(ByVal theOrder As SortOrder)
            order = theOrder
        End Sub
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Headers are compared with String.Compare, and negating the result reverses the order
            ' for any setting other than Ascending.
            Dim result As Integer = [String].Compare(CType(x,  _
             ListViewGroup).Header, CType(y, ListViewGroup).Header)
            If order = SortOrder.Ascending Then
                Return result
            Else
                Return -result
            End If
        End Function

    End Class

    ' Implements the manual sorting of items by column.
    Class ListViewItemComparer
        Implements IComparer
        Private col As Integer
        Public Sub New()
            col = 0
        End Sub
        Public Sub New(ByVal column As Integer)
            col = column
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Both items must have a subitem at this column. The result follows the list's Sorting.
            Dim result As Integer = [String].Compare(CType(x, ListViewItem).SubItems(col).Text, CType(y, ListViewItem).SubItems(col).Text)
            ' The direction is read from the owning list's Sorting property each time, not stored
            ' in the comparer.
            If CType(x, ListViewItem).ListView.Sorting = SortOrder.Descending Then Return -result
            Return result
        End Function
    End Class

    Private Sub lsvResults_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles lsvResults.ItemDrag
        If e.Button = MouseButtons.Left Then
            ' _selItem is set before itemDrag runs, so the dragged item is used even if it is not
            ' the selected one.
            _selItem = e.Item
            itemDrag()
        End If
    End Sub

    Private Sub txbMatch_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txbMatch.KeyDown
        If e.KeyCode.Equals(Keys.Enter) Then
            ' The event args are passed as Nothing, so Enter starts the same search as clicking
            ' the button.
            btnSearch_Click(sender, Nothing)
        End If

    End Sub

    Private Sub tvwExplorer_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwExplorer.BeforeExpand

    End Sub

    Private Sub CheckBoxZoomResult_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxZoomResult.CheckedChanged
        If CheckBoxZoomResult.Checked Then
            ' Zoom fits the image to the box and keeps its aspect ratio, while CenterImage shows
            ' it at its actual size.
            pcbResult.SizeMode = PictureBoxSizeMode.Zoom
        Else
            pcbResult.SizeMode = PictureBoxSizeMode.CenterImage
        End If
    End Sub

    Private Delegate Function AddNodeDelegate(ByVal node As TreeNode) As Integer
    Private Delegate Sub SuspendLayoutDelegate()
    Private Delegate Sub ResumeLayoutDelegate(ByVal performLayout As Boolean)
    Private Delegate Sub ExpandDelegate()
    Private Delegate Sub CollapseDelegate()
    Private Delegate Sub ClearDelegate()
    Private Delegate Sub RemoveDelegate()
    Private Enum ItemScope
        All = 0
        Parent = 1
        Children = 2
    End Enum

    Public Delegate Sub Add(ByVal i As Integer)
End Class
