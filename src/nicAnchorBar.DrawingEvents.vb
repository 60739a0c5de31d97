' Keeps the form's explorer tree, selector tree and selection list in step with Visio drawing
' events. Handlers either change the explorer tree at once or queue nodes in nodesForDeletion,
' nodesForReorder and nodesForSelection and set updatePageNames, and HandleNonePending later works
' through those queues in one batch. Shapes are matched to tree nodes and to theDrawing.Items by
' the shape's unique ID string, which is both the node key and the node Tag. When Visio undo is
' enabled, handlers that change the tree record an undo unit for the affected node. Exceptions are
' logged and shown in Visio rather than passed to the caller.
Imports Microsoft.Office.Interop.Visio
Imports System.Runtime.InteropServices

Partial Public Class nicAnchorBar
    Inherits Form

    'this is to avoid having to update pagenames each time a shape is deleted
    'even if the page was renamed, no need to check on unaffected pages


    <CLSCompliant(False)> _
    Public Sub HandleNonePending(allPages As Pages)
        ' Works through the deferred work in a fixed order: page names, node deletions, child
        ' reordering, then selections.
        Try
            ' updatePageNames is set by HandlePageAdded and HandlePageDeleted, and every page is
            ' rechecked rather than only the affected one; Visio's Pages collection is 1-based,
            ' hence 1 To Count.
            If updatePageNames Then
                For index As Integer = 1 To allPages.Count
                    HandlePageNameChanged(allPages.ItemU(index))
                Next
            End If
            ' Reset even when no rescan ran, so the next call skips the page pass unless a page
            ' event has set the flag again.
            updatePageNames = False
            If nodesForDeletion.Count > 0 Then
                ' Layout is suspended for the batch so the tree is not laid out again after each
                ' single removal.
                tvwExplorer.SuspendLayout()
                Try
                    ' nodesForDeletion is keyed by the node itself, so each node is removed once;
                    ' if one removal throws, the rest of this batch is skipped.
                    For Each removedNode As TreeNode In nodesForDeletion.Values
                        removedNode.Remove()
                    Next
                Catch ex As Exception
                    Common.LogException(ex)
                    Common.DisplayException(Globals.ThisAddIn.Application, ex)
                End Try
                ' Cleared outside the inner Try, so the queue is emptied even after a failure and
                ' those nodes are not retried on the next call.
                nodesForDeletion.Clear()

                tvwExplorer.ResumeLayout()
            End If

            If nodesForReorder.Count > 0 Then
                tvwExplorer.SuspendLayout()
                Try
                    For Each reorderNode As TreeNode In nodesForReorder.Values
                        ' Each parent queued by addItemNode or HandleConnectedItems is reordered
                        ' once here instead of once per inserted child.
                        reorderChildren(reorderNode, True)
                    Next
                Catch ex As Exception
                    Common.LogException(ex)
                    Common.DisplayException(Globals.ThisAddIn.Application, ex)
                End Try
                nodesForReorder.Clear()

                tvwExplorer.ResumeLayout()
            End If


            If nodesForSelection.Count > 0 Then
                Try
                    For Each selectedNode As TreeNode In nodesForSelection.Values
                        ' Selection goes through each node's own TreeView, so nodes from either
                        ' tree view can be queued; if several nodes of one tree are queued, the
                        ' last one enumerated stays selected.
                        selectedNode.TreeView.SelectedNode = selectedNode
                    Next
                Catch ex As Exception
                    Common.LogException(ex)
                    Common.DisplayException(Globals.ThisAddIn.Application, ex)
                End Try
                nodesForSelection.Clear()
            End If
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandlePageNameChanged(modifiedPage As Page)

        Try
            ' Nodes are found by page, so a renamed page still maps to its old node.
            Dim pageNode As TreeNode = findPageNode(modifiedPage, tvwExplorer) 'locate the renamed page
            If Not pageNode Is Nothing Then
                Dim canUndo As Boolean = visioApplication.UndoEnabled
                ' A blank or whitespace-only page name is replaced by the node's text, so the page
                ' falls back to its last known name; any other name is copied to the node.
                If modifiedPage.Name.Trim.Length = 0 Then
                    modifiedPage.Name = pageNode.Text
                Else
                    pageNode.Text = modifiedPage.Name
                End If
            End If

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandleDocumentNameChanged(modifiedDoc As Document)
        Try
            ' The root node at index 0 is the document node; with an empty tree Item(0) throws,
            ' and the error is logged and shown.
            tvwExplorer.Nodes.Item(0).Text = modifiedDoc.Name

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandlePageAdded(addedPage As Page)
        Try
            ' Checking first keeps a second event for the same page from adding a duplicate node.
            If findPageNode(addedPage, tvwExplorer) Is Nothing Then 'not there yet
                ' visGetOrMakeGUID gets the page sheet's GUID, creating one if the sheet has none. The
                ' page goes under the document root node at index 0.
                Dim pageNode As TreeNode = tvwExplorer.Nodes.Item(0).Nodes.Add(addedPage.PageSheet.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID), addedPage.Name)
                ' Page nodes keep the Page object in Tag, while shape nodes keep the unique ID
                ' string.
                pageNode.Tag = addedPage
                ' Image 1 is used for both states, so the page icon does not change when the node
                ' is selected.
                pageNode.ImageIndex = 1
                pageNode.SelectedImageIndex = pageNode.ImageIndex
                If visioApplication.UndoEnabled Then
                    ' True marks the unit as an addition; it is built after the node exists so it
                    ' can refer to it.
                    visioApplication.AddUndoUnit(New PageAddDeleteUndoUnit(pageNode, True))
                End If
            End If
            ' Set even when the node already existed, so HandleNonePending still recomputes all
            ' page node texts.
            updatePageNames = True

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandlePageDeleted(deletedPage As Page)
        Try
            Dim pageNode As TreeNode = findPageNode(deletedPage, tvwExplorer)
            If Not pageNode Is Nothing Then
                If visioApplication.UndoEnabled Then
                    ' False marks a deletion; the unit is built while the node is still attached
                    ' to the tree.
                    visioApplication.AddUndoUnit(New PageAddDeleteUndoUnit(pageNode, False))
                End If
                pageNode.Remove()
            End If
            ' Page names are rechecked on the next HandleNonePending even when no node was found
            ' for the deleted page.
            updatePageNames = True
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandleSelectionChanged(page As Page, ByVal nicShapes As System.Collections.Generic.Queue(Of Shape), vneShapes As System.Collections.Generic.Queue(Of Shape))
        Try

            Dim shapeUniqueID As String = Nothing
            Dim nic As nicItem = Nothing
            Dim shp As Microsoft.Office.Interop.Visio.Shape = Nothing
            Dim itemsEnum As System.Collections.IEnumerator = Nothing

            Dim lsvSel = Me.ListViewSelection

            ' The list view settings are applied again on every selection change.
            lsvSel.ShowGroups = True
            lsvSel.FullRowSelect = True
            lsvSel.View = View.Details
            lsvSel.ShowItemToolTips = True
            lsvSel.HeaderStyle = ColumnHeaderStyle.Clickable
            lsvSel.LabelEdit = False
            lsvSel.MultiSelect = False
            lsvSel.HideSelection = False

            lsvSel.Scrollable = True
            lsvSel.Sorting = SortOrder.Ascending


            ' Items and columns are rebuilt from scratch, so the list shows only the current
            ' selection: the item text followed by four subitem columns.
            lsvSel.Items.Clear()
            lsvSel.Columns.Clear()
            lsvSel.Columns.Add("Item")
            lsvSel.Columns.Add("Part Number")
            lsvSel.Columns.Add("Product Description")
            lsvSel.Columns.Add("Master Name")
            lsvSel.Columns.Add("Quantity")
            itemsEnum = nicShapes.GetEnumerator


            ' With no shapes selected, the explorer falls back to selecting the page's node.
            If nicShapes.Count = 0 Then
                tvwExplorer.SelectedNode = findPageNode(page, tvwExplorer)
                If tvwExplorer.SelectedNode IsNot Nothing Then
                    tvwExplorer.SelectedNode.EnsureVisible()
                End If
            End If


            While itemsEnum.MoveNext
                shp = itemsEnum.Current
                ' visGetOrMakeGUID gives the shape a GUID if it has none, so every selected shape
                ' has a key to match against theDrawing.Items.
                shapeUniqueID = shp.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)
                ' Shapes that are not in theDrawing.Items get no row; Any and then First scan the
                ' item list twice for a match.
                If theDrawing.Items.Any(Function(it) it.UniqueID = shapeUniqueID) Then
                    nic = theDrawing.Items.First(Function(it) it.UniqueID = shapeUniqueID)
                    ' The row key is the unique ID, which lets HandleItemNameChanged find the row
                    ' with ContainsKey; image 0 is used for all rows.
                    Dim lsItem As ListViewItem = lsvSel.Items.Add(shapeUniqueID, nic.FullDescription, 0)
                    lsItem.Tag = shapeUniqueID
                    lsItem.ToolTipText = nic.FullDescription
                    Dim foundProduct As nicProduct = Nothing
                    ' The part number is looked up in ListOfProducts first and then in
                    ' ListOfSubProducts; if it is in neither, foundProduct stays Nothing.
                    If Not nic.NICProduct.PartNumber Is Nothing Then
                        If theDrawing.ListOfProducts.ContainsKey(nic.NICProduct.PartNumber) Then
                            foundProduct = theDrawing.ListOfProducts(nic.NICProduct.PartNumber)
                        Else
                            If theDrawing.ListOfSubProducts.ContainsKey(nic.NICProduct.PartNumber) Then
                                foundProduct = theDrawing.ListOfSubProducts(nic.NICProduct.PartNumber)
                            End If
                        End If
                    End If
                    ' A known product fills part number, description and master name; otherwise
                    ' two blanks are added and the full description goes in the master name
                    ' column, so the column count stays the same.
                    If Not foundProduct Is Nothing Then
                        lsItem.SubItems.Add(nic.NICProduct.PartNumber)
                        lsItem.SubItems.Add(nic.NICProduct.Description)
                        lsItem.SubItems.Add(nic.NICMaster.Name)
                    Else
                        lsItem.SubItems.Add("")
                        lsItem.SubItems.Add("")
                        lsItem.SubItems.Add(nic.FullDescription)
                    End If
                    ' SubItems(0) is the row's own text, so quantity is SubItems(4), the index
                    ' HandleItemNameChanged compares against.
                    lsItem.SubItems.Add(nic.Quantity)
                    ' The list was cleared above, so Count is 1 only for the first matching shape,
                    ' and only that shape drives the explorer selection.
                    If lsvSel.Items.Count = 1 Then
                        tvwExplorer.SelectedNode = findShapeNode(shapeUniqueID, tvwExplorer)
                        If tvwExplorer.SelectedNode IsNot Nothing Then
                            tvwExplorer.SelectedNode.EnsureVisible()
                        End If
                    End If

                    'If nic ISNOT NOTHING THEN...it is for sure a NIC shape
                    If theDrawing.IsNicShape(nic.Shape) Then
                        Dim selectedItem As TreeNode = findShapeNode(nic, tvwSelector)
                        If Not selectedItem Is Nothing Then
                            tvwSelector.SelectedNode = selectedItem
                            tvwSelector.SelectedNode.EnsureVisible()
                        End If
                    End If
                End If
            End While
            lsvSel = Nothing

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    Private Sub SetGroups(column As Integer)

        Return

    End Sub 'SetGroups

    Private Function CreateGroupsTable(ByVal column As Integer) As Hashtable

        Dim lvGroupsTable As New Hashtable()


        Return lvGroupsTable
    End Function


    <CLSCompliant(False)> _
    Public Sub HandleShapeAdded(shp As Shape)
        Try
            ' The GUID is the key used both for tree node lookup and for matching
            ' theDrawing.Items.
            Dim shapeID As String = shp.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)
            'See if the shape is already listed in the drawing explorer
            Dim treeShape As TreeNode = findShapeNode(shapeID, tvwExplorer)
            ' A shape already in the tree is only reselected, in the Else branch below.
            If treeShape Is Nothing Then 'if this is nothing the shape does not exist in the tree
                'find out if the containing page of the shape is already known

                Dim pageNode As TreeNode = findPageNode(shp.ContainingPage, tvwExplorer)
                If Not pageNode Is Nothing Then
                    'ok, the new item is on a known page
                    'now find out if is NIC or VNE or...?
                    If theDrawing.Items.Any(Function(it As nicItem) it.UniqueID = shapeID) Then
                        Dim nic As nicItem = theDrawing.Items.First(Function(it As nicItem) it.UniqueID = shapeID)
                        'Now find if the shape added has a parent shape
                        'this will be the case if it has been pasted onto an other one
                        'this could be checked via nic.getParent(), but we want to avoid
                        'the overhead calculating this for all shapes
                        Dim newTreeNode As TreeNode = Nothing

                        ' addItemNode returns the new node through its ByRef argument, which stays
                        ' Nothing if it failed.
                        addItemNode(nic, pageNode, newTreeNode)
                        pageNode.Expand()
                        ' Expanding the new node's parent shows it when it was placed under
                        ' another shape rather than directly under the page.
                        If Not newTreeNode Is Nothing Then newTreeNode.Parent.Expand()
                        If Not newTreeNode Is Nothing Then
                            If visioApplication.UndoEnabled Then
                                ' The undo unit is recorded only after the node exists.
                                visioApplication.AddUndoUnit(New ShapeAddDeleteUndoUnit(newTreeNode))
                            End If
                        End If
                        If Not newTreeNode Is Nothing Then
                            tvwExplorer.SelectedNode = newTreeNode
                        End If
                    Else
                        'something wrong
                        SyncTreeWithDrawing(False, False)
                    End If
                End If
            Else
                If theDrawing.Items.Any(Function(it As nicItem) it.UniqueID = shapeID) Then
                    Dim nic As nicItem = theDrawing.Items.First(Function(it As nicItem) it.UniqueID = shapeID)
                    tvwExplorer.SelectedNode = treeShape
                    'the nic item exists, wy is the shape node not selected, but another node selected
                    tvwExplorer_AfterSelect(Nothing, New TreeViewEventArgs(treeShape))
                Else
                    SyncTreeWithDrawing(False, False)
                End If
            End If

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the signature of TreeNodeCollection.Add(key, text, imageIndex, selectedImageIndex),
    ''' so Add can be run through Control.Invoke on the tree view's thread.
    ''' </summary>
    Private Delegate Function AddDelegate(nodeKey As String, nodeName As String, intImageIndex As Integer, intSelectedImageIndex As Integer) As TreeNode

    ''' <summary>
    ''' Places the item under its parent shape's node when that node exists, and otherwise under the
    ''' page node, returning the new node through shapeNode.
    ''' </summary>
    Private Sub addItemNode(nic As nicItem, pageNode As TreeNode, ByRef shapeNode As TreeNode)
        Try


            If Not nic.ParentShape Is Nothing Then 'create child node 
                ' The parent shape is looked up in the same tree view as the page node.
                Dim parentTreeNode As TreeNode = findShapeNode(nic.ParentUniqueID, pageNode.TreeView)
                If parentTreeNode Is Nothing Then 'parent not found, we add the child node directly to the page node
                    parentTreeNode = pageNode
                    ' tnLast is set to the target node first because AddressOf tnLast.Nodes.Add
                    ' binds to that node's collection when the delegate is created; it is then
                    ' overwritten with the node Invoke returns.
                    tnLast = parentTreeNode
                    ' A child whose parent has no node goes directly under the page, still with
                    ' image 1, the same image as other child nodes.
                    tnLast = parentTreeNode.TreeView.Invoke(New AddDelegate(AddressOf tnLast.Nodes.Add), New Object() {nic.UniqueID, nic.FullDescription, 1, 1})
                    tnLast.Tag = nic.UniqueID
                    shapeNode = tnLast
                Else

                    tnLast = parentTreeNode
                    tnLast = parentTreeNode.TreeView.Invoke(New AddDelegate(AddressOf tnLast.Nodes.Add), New Object() {nic.UniqueID, nic.FullDescription, 1, 1})
                    tnLast.Tag = nic.UniqueID
                    shapeNode = tnLast
                    ' The parent is queued once for reordering in HandleNonePending, since the new
                    ' child was appended at the end.
                    If Not nodesForReorder.ContainsKey(parentTreeNode) Then
                        nodesForReorder.Add(parentTreeNode, parentTreeNode)
                    End If
                End If
            Else
                tnLast = pageNode
                ' Top-level shapes get image 2, which tells them apart from child shapes, which
                ' get image 1.
                tnLast = pageNode.TreeView.Invoke(New AddDelegate(AddressOf tnLast.Nodes.Add), New Object() {nic.UniqueID, nic.FullDescription, 2, 2})
                tnLast.Tag = nic.UniqueID
                shapeNode = tnLast

            End If
            ' Sets Tag again after the branches, so every path ends with the unique ID in Tag.
            shapeNode.Tag = nic.UniqueID
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandleShapeDeleted(deletedItem As Shape, childItemsDeleted As Boolean, newParent As Shape)
        Try
            Dim deletedID As String = deletedItem.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)
            Dim newParentID As String

            Dim parentTreeNode As TreeNode

            ' A shape with no node in the tree needs no tree change.
            Dim treeShape As TreeNode = findShapeNode(deletedID, tvwExplorer)

            If Not treeShape Is Nothing Then
                ' Without a new parent, children move to the deleted node's own parent; with one,
                ' they move to the page node.
                If newParent Is Nothing Then
                    parentTreeNode = treeShape.Parent
                Else
                    newParentID = newParent.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)
                    parentTreeNode = findPageNode(deletedItem.ContainingPage, tvwExplorer)
                End If

                'if the parent noda is not a pagenode, this is what is we want
                'if the parent node is a shape node, it means the shape is a child shape
                'and as such its deletion has triggered the avent in the Application event,
                'so we must not do anything here

                Dim bCanUndo As Boolean = visioApplication.UndoEnabled

                ' Children are moved only when they were not deleted together with the shape.
                If (Not parentTreeNode Is Nothing) And (Not childItemsDeleted) Then

                    ' The first child is taken each time until none are left, since removing a
                    ' node shifts the rest of the collection.
                    While treeShape.GetNodeCount(False) > 0
                        'moved the ID declaration down so this one is only called
                        'when there is actutally something to do
                        Dim childUniqueID As String 'I need it to check if it's a NIC shape
                        Dim tmpNode As TreeNode = treeShape.Nodes(0)
                        tmpNode.Remove()
                        ' Child Tags hold the unique ID string set by addItemNode.
                        childUniqueID = tmpNode.Tag.ToString
                        If theDrawing.Items.Any(Function(it As nicItem) it.UniqueID = childUniqueID) Then
                            Dim nic As nicItem = theDrawing.Items.First(Function(it As nicItem) it.UniqueID = childUniqueID)
                            ' Only children that match an item with a NICMaster are re-added; the
                            ' rest stay detached. For example, of three children where two have
                            ' masters, two move up and one is dropped.
                            If Not nic.NICMaster Is Nothing Then
                                parentTreeNode.Nodes.Add(tmpNode)
                            End If
                        End If
                    End While
                End If

                ' The node is not removed here; it stays visible until HandleNonePending removes
                ' it, and the key check keeps it queued only once.
                If Not nodesForDeletion.ContainsKey(treeShape) Then
                    nodesForDeletion.Add(treeShape, treeShape)
                End If
            End If

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandleItemNameChanged(modifiedItem As Shape)
        Try
            Dim modifiedItemID As String = modifiedItem.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)
            Dim treeShape As TreeNode = findShapeNode(modifiedItemID, tvwExplorer)
            If Not treeShape Is Nothing Then
                'test the undo
                If visioApplication.UndoEnabled Then
                    ' The undo unit is built before the text changes, so it sees the node's old
                    ' text.
                    visioApplication.AddUndoUnit(New TextChangeUndoUnit(treeShape))
                End If

                If theDrawing.Items.Any(Function(it As nicItem) it.UniqueID = modifiedItemID) Then
                    Dim nic As nicItem = theDrawing.Items.First(Function(it As nicItem) it.UniqueID = modifiedItemID)
                    ' The item is pointed at the shape object from this event before its
                    ' description is read.
                    nic.Shape = modifiedItem
                    ' The explorer text shows the description plus the shape's page ID in
                    ' brackets, e.g. "Valve [12]".
                    treeShape.Text = nic.FullDescription & " [" & nic.Shape.ID.ToString + "]"
                    ' The list row is updated only if the shape is part of the current selection.
                    If ListViewSelection.Items.ContainsKey(nic.UniqueID) Then
                        ListViewSelection.Items(nic.UniqueID).Text = nic.FullDescription
                        ' SubItems(4) is the quantity column; a different quantity triggers a full
                        ' tree resync before the cell is updated.
                        If ListViewSelection.Items(nic.UniqueID).SubItems(4).Text <> nic.Quantity.ToString Then
                            SyncTreeWithDrawing(False, False)
                            ListViewSelection.Items(nic.UniqueID).SubItems(4).Text = nic.Quantity.ToString
                        End If
                    End If
                Else
                    SyncTreeWithDrawing(False, False)
                End If

            End If
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ' <summary>
    ' Creates an anchor window as an anchorbar taskpane and adds this form to it.
    ' </summary>
    ' <param name="visioApplication">Instance of the Visio application on which the taskpane will be shown.</param>
    ' <returns>window - the anchor window instance of the Visio taskpane</returns>
    <CLSCompliant(False)> _
    Public Function ShowAnchorBar(visioApplication As Microsoft.Office.Interop.Visio.Application) As Microsoft.Office.Interop.Visio.Window
        Try
            ' Kept in a field so the other handlers can check UndoEnabled and add undo units.
            Me.visioApplication = visioApplication
            ' The two window state flags are combined so the window opens visible and docked on
            ' the right.
            Dim vWinState As Object = VisWindowStates.visWSVisible Or VisWindowStates.visWSDockedRight
            theAnchorWindow = AnchorBarUsage.AddAnchorWindow(visioApplication, "MineRo Explorer", vWinState, VisWinTypes.visAnchorBarAddon)
            theAnchorWindow.MergeCaption = "NCS Explr"
            theAnchorWindow.MergeID = "{22C8625F-E751-40AA-9C1B-7AB887E760EB}"
            ' The form is placed inside the anchor window after the window's merge properties have
            ' been set.
            AnchorBarUsage.AddFormToAnchorWindow(Me.AnchorWindow, Me)
            Me.Refresh()

        Catch ex As COMException
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        ' Returned even after a COM failure, when the field still holds whatever value it had
        ' before the call.
        Return theAnchorWindow
    End Function

    <CLSCompliant(False)> _
    Public Sub HandleConnectedItems(parentItem As Shape, childItem As Shape, parentPoint As Cell)
        ' This overload always records an undo unit.
        HandleConnectedItems(parentItem, childItem, parentPoint, True)
    End Sub

    <CLSCompliant(False)> _
    Public Sub HandleConnectedItems(parentItem As Shape, childItem As Shape, parentPoint As Cell, doUndoUnit As Boolean)
        Try

            ' Connections across pages are refused by throwing an ApplicationException, which the
            ' matching Catch below logs and shows.
            If parentItem.ContainingPage IsNot childItem.ContainingPage Then
                Throw New ApplicationException(My.Resources.Resources.ErrorShapesNotOnSamePage)
            End If

            Dim shapeTreeNode As TreeNode
            Dim childShapeUniqueID As String
            Dim parentTreeNode As TreeNode

            Dim isParentANICshape As Boolean = False
            If theDrawing.IsNicShape(parentItem) Or theDrawing.IsVNEShape(parentItem) Then
                isParentANICshape = True
            End If

            Dim isChildANICshape As Boolean = False
            If theDrawing.IsNicShape(childItem) Or theDrawing.IsVNEShape(childItem) Then
                isChildANICshape = True
            End If

            ' Both shapes must be NIC or VNE shapes; leaving here, before SuspendLayout, needs no
            ' ResumeLayout.
            If Not isParentANICshape Or Not isChildANICshape Then
                Exit Sub
            End If

            ' Every path after this point, including both Catch blocks, calls ResumeLayout.
            tvwExplorer.SuspendLayout()

            Dim parentShapePage As TreeNode = findPageNode(parentItem.ContainingPage, tvwExplorer)
            'unlike when it is invoked from shape.deleted this event handler passes the parent as an argument
            Dim parentShapeID As String = parentItem.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)
            parentTreeNode = findShapeNode(parentShapeID, tvwExplorer)

            ' A parent missing from the tree is added through HandleShapeAdded and then looked up
            ' again; it can still be Nothing.
            If parentTreeNode Is Nothing Then
                'if this is triggered from a pastletter event the parent may not be available in the explorer
                'we invoke the handler for shape added
                HandleShapeAdded(parentItem)
                parentTreeNode = findShapeNode(parentShapeID, tvwExplorer)
            End If

            childShapeUniqueID = childItem.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)
            shapeTreeNode = findShapeNode(childShapeUniqueID, tvwExplorer)
            ' A missing child is added the same way; an existing child has its connection
            ' rechecked and its text refreshed.
            If shapeTreeNode Is Nothing Then
                'if this is triggering from a pastletter event the shpe may not be available in the tree
                'we invoke the handler for shape added
                HandleShapeAdded(childItem)
                shapeTreeNode = findShapeNode(childShapeUniqueID, tvwExplorer)
            Else
                If theDrawing.Items.Any(Function(it As nicItem) it.UniqueID = childShapeUniqueID) Then
                    Dim nic As nicItem = theDrawing.Items.First(Function(it As nicItem) it.UniqueID = childShapeUniqueID)
                    nic.CheckConnection()
                    shapeTreeNode.Text = nic.FullDescription
                Else
                    SyncTreeWithDrawing(False, False)
                End If
            End If

            'the shape may exist in the tree (e.g. reconnect), so testing the above is not enough
            If doUndoUnit AndAlso visioApplication.UndoEnabled Then
                Try
                    If (parentTreeNode IsNot Nothing) And (shapeTreeNode IsNot Nothing) Then
                        visioApplication.AddUndoUnit(New ItemConnectionUndoUnit(parentTreeNode, shapeTreeNode))
                    End If
                Catch ex As Exception
                    Common.LogException(ex)
                    Common.DisplayException(Globals.ThisAddIn.Application, ex)
                End Try
            End If

            If (Not parentTreeNode Is Nothing) And (Not shapeTreeNode Is Nothing) Then
                ' A TreeNode can belong to only one collection, so it is removed before being
                ' added under the parent.
                shapeTreeNode.Remove()
                parentTreeNode.Nodes.Add(shapeTreeNode)
                ' The parent is queued for reordering because the child was appended at the end of
                ' its children.
                If Not nodesForReorder.ContainsKey(parentTreeNode) Then
                    nodesForReorder.Add(parentTreeNode, parentTreeNode)
                End If
                parentTreeNode.Expand()
                shapeTreeNode.EnsureVisible()
                tvwExplorer.SelectedNode = shapeTreeNode

            End If
            tvwExplorer.ResumeLayout()
        Catch ex As ApplicationException
            tvwExplorer.ResumeLayout()
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        Catch ex As Exception
            tvwExplorer.ResumeLayout()
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub


    <CLSCompliant(False)> _
    Public Sub HandleDisconnectedItem(ItemShape As Shape)
        Try
            If ItemShape Is Nothing Then
                Exit Sub
            End If
            Dim parentPage As Page = ItemShape.ContainingPage
            ' The shape's GUID is both the explorer node key and the theDrawing.Items key.
            Dim shapeUniqueID As String = ItemShape.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID)  'this event handler passes the child shape as added shape
            Dim shapeTreeNode As TreeNode = findShapeNode(shapeUniqueID, tvwExplorer)
            ' A shape with no node in the tree leaves nothing to move.
            If shapeTreeNode Is Nothing Then Exit Sub
            If isShapeNode(shapeTreeNode.Parent) Then
                Dim parentTreeNode As TreeNode = shapeTreeNode.Parent
                Dim parentShapeUniqueID As String = parentTreeNode.Tag
                Dim parentShape As Shape = parentPage.Shapes.ItemU("*" & parentShapeUniqueID)
            End If

            ' A disconnected item goes back to the top level of its page.
            Dim parentPageNode As TreeNode = findPageNode(parentPage, tvwExplorer)
            If visioApplication.UndoEnabled Then
                ' The undo unit pairs the page node with the shape node before the node is moved.
                visioApplication.AddUndoUnit(New ItemConnectionUndoUnit(parentPageNode, shapeTreeNode))
            End If
            shapeTreeNode.Remove()
            parentPageNode.Nodes.Add(shapeTreeNode)
            ' The item's connection is rechecked so the node text matches its disconnected state.
            If theDrawing.Items.Any(Function(it As nicItem) it.UniqueID = shapeUniqueID) Then
                Dim nic As nicItem = theDrawing.Items.First(Function(it As nicItem) it.UniqueID = shapeUniqueID)
                nic.CheckConnection()
                shapeTreeNode.Text = nic.FullDescription
            Else
                SyncTreeWithDrawing(False, False)
            End If

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    Public Sub FilterSearch(what As Integer, criteria As String)
        ' what selects the field to search: 0 part number, 1 description, 2 master name, 3 product
        ' line, 4 range, 5 GetFilteredProducts.
        Try
            Dim prods As IEnumerable(Of nicProduct)
            lsvResults.Items.Clear()
            Select Case what
                Case 0
                    ' String.Contains is an ordinal, case-sensitive match, so for cases 0 to 4
                    ' "ab" does not match "AB".
                    prods = theDrawing.Products.Where(Function(p As nicProduct) p.PartNumber.Contains(criteria))
                Case 1
                    prods = theDrawing.Products.Where(Function(p As nicProduct) p.Description.Contains(criteria))
                Case 2
                    prods = theDrawing.Products.Where(Function(p As nicProduct) p.MasterName.Contains(criteria))
                Case 3
                    prods = theDrawing.Products.Where(Function(p As nicProduct) p.ProductLine.Contains(criteria))
                Case 4
                    ' Range is turned into text first, so a search for "10" matches ranges whose
                    ' text contains 10.
                    prods = theDrawing.Products.Where(Function(p As nicProduct) p.Range.ToString.Contains(criteria))
                Case 5
                    ' Only this case lowercases the criteria before passing it on.
                    prods = theDrawing.GetFilteredProducts(criteria.ToLower)

            End Select
            For Each prod In prods
                Dim lvLi As ListViewItem = Nothing
                ' Rows are keyed by part number and show the full description and range joined by
                ' " - ", with image 3.
                lvLi = lsvResults.Items.Add(prod.PartNumber, prod.FullDescription & " - " & prod.Range, 3)
                lvLi.ImageIndex = lvLi.ImageIndex
                ' Tag holds the product object itself, not a key.
                lvLi.Tag = prod
            Next

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

End Class
