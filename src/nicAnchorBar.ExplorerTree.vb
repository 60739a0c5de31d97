' Builds and maintains two tree views on a Visio-hosted form: an explorer tree that mirrors the
' drawing's pages and item shapes, and a product selector tree. Refreshes are handed to background
' workers through positional argument arrays. Helper routines sort tree nodes into kinds by the
' object or string in their Tag, find page and shape nodes by GUID key or by master and part
' number, and rebuild child order from item positions. Node tags can be Visio pages, nicItem,
' nicMaster or nicProduct objects, or GUID strings, so most lookups compare a tag string against
' theDrawing.Items by UniqueID or shape ID. The constructor must run first, because it sets
' theDrawing and visioApplication, which the routines below read.
Imports System.Array
Imports System.ComponentModel

Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools

Partial Public Class nicAnchorBar
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "Properties"
    Private nodesForReorder As New Dictionary(Of TreeNode, TreeNode)
    Private nodesForSelection As New Dictionary(Of TreeNode, TreeNode)
    Private nodesForDeletion As New Dictionary(Of TreeNode, TreeNode)

#Region "Regions"
#End Region


#Region "Workers"


#End Region

#Region "Visio Application"


#End Region

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Binds the form to one drawing: the Visio application comes from the drawing's document, and
    ''' the bill-of-materials list, keyed by string with integer values, starts empty.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub New(ByVal dwg As nicDrawing)
        InitializeComponent()
        theDrawing = dwg
        visioApplication = theDrawing.Document.Application
        _BOM = New SortedList(Of String, Integer)
    End Sub

#End Region

#Region "Methods"

#Region "Drawing Explorer"

    ''' <summary>
    ''' Syncs the drawing explorer tree with the drawing.
    ''' </summary>
    ''' <remarks></remarks>
    <CLSCompliant(False)> _
    Public Sub SyncTreeWithDrawing(ByVal all As Boolean, copyToClipboard As Boolean)
        ' A refresh that is already running wins: if the worker is busy, the call returns without
        ' queuing anything; otherwise the idle worker is disposed and replaced by a new one.
        Try
            If BOMWorker Is Nothing Then

            Else
                If BOMWorker.IsBusy Then Exit Sub
                BOMWorker.Dispose()
                BOMWorker = Nothing
            End If

            BOMWorker = New System.ComponentModel.BackgroundWorker()
            BOMWorker.WorkerReportsProgress = True
            BOMWorker.WorkerSupportsCancellation = True

            ' With all set, every child under the root node is removed before the worker runs;
            ' otherwise the existing nodes stay.
            If all Then tvwExplorer.Nodes(0).Nodes.Clear()

            ' The arguments are positional and slot 0 is left empty. Slots 1 to 8 hold the
            ' drawing, the tree, the root node, the selected node or Nothing, the all flag, the
            ' active page, the clipboard flag and the BOM list view.
            Dim arguments(8) As Object
            arguments(1) = theDrawing
            arguments(2) = tvwExplorer
            arguments(3) = tvwExplorer.Nodes(0)
            If tvwExplorer.SelectedNode Is Nothing Then
                arguments(4) = Nothing
            Else
                arguments(4) = tvwExplorer.SelectedNode 'Ok
            End If
            arguments(5) = all
            arguments(6) = theDrawing.Document.Application.ActivePage
            arguments(7) = copyToClipboard
            arguments(8) = ListViewBOM
            ' The BOM list is cleared on the UI thread before the worker starts, so each run
            ' begins from an empty list.
            _BOM.Clear()

            BOMWorker.RunWorkerAsync(arguments)
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

#End Region

#Region "Product Selector"

    ''' <summary>
    ''' Syncs the alternative products to a treeview.
    ''' </summary>
    ''' <remarks></remarks>
    <CLSCompliant(False)> _
    Public Sub SyncProducts()
        ' Unlike the explorer refresh, an idle products worker is reused rather than replaced, and
        ' a busy one makes the call a no-op.
        If ProductsWorker Is Nothing Then
            ProductsWorker = New System.ComponentModel.BackgroundWorker()
        ElseIf ProductsWorker.IsBusy Then
            Exit Sub
        End If
        ProductsWorker.WorkerReportsProgress = True
        ProductsWorker.WorkerSupportsCancellation = True

        ' Both views are emptied on the UI thread before they are passed to the worker along with
        ' the add-in's product list.
        tvwSelector.Nodes.Clear()
        lsvResults.Items.Clear()

        ' This array uses slots 0 to 3, unlike the explorer arguments, which start at slot 1.
        Dim arguments(3) As Object
        arguments(0) = theDrawing
        arguments(1) = tvwSelector
        arguments(2) = lsvResults
        arguments(3) = Globals.ThisAddIn.Products

        ProductsWorker.RunWorkerAsync(arguments)

      
    End Sub

#End Region

#Region "Selection"

    Private updatePageNames As Boolean = False

#Region "Helper Routines"

    ''' <summary>
    ''' Shows the page in each open Visio window whose document owns it. The Windows collection is
    ''' 1-based, hence the loop from 1. COM errors are logged and displayed; other exceptions
    ''' propagate to the caller.
    ''' </summary>
    Private Sub activatePage(ByVal pageToActivate As Visio.Page)

        Dim pageDocument As Visio.Document
        Dim currentWindow As Visio.Window
        Dim windowCount As Int16
        Dim i As Int16

        Try
            pageDocument = pageToActivate.Document
            windowCount = visioApplication.Windows.Count
            For i = 1 To windowCount
                currentWindow = visioApplication.Windows(i)
                If currentWindow.Document Is pageDocument Then
                    currentWindow.Page = pageToActivate
                End If
            Next
        Catch ex As COMException
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the node's tag as a Visio page when isPageNode accepts the node, otherwise Nothing.
    ''' </summary>
    Private Function getPageFromNode(ByVal pageNode As TreeNode) As Visio.Page

        Dim nodePage As Visio.Page = Nothing

        If isPageNode(pageNode) Then
            nodePage = DirectCast(pageNode.Tag, Visio.Page)
        Else
            nodePage = Nothing
        End If

        Return (nodePage)

    End Function

    ''' <summary>
    ''' Climbs parent links from the given node until isPageNode accepts one. For example, a shape
    ''' node nested under another shape on a page returns that page, while reaching the root without
    ''' a page returns Nothing.
    ''' </summary>
    Private Function findPageContainingItem(ByVal ItemNode As TreeNode) As Visio.Page
        'This function assumes all shapes are on a page.

        Dim currentPage As Visio.Page = Nothing
        Dim itemParent As TreeNode = ItemNode

        Try
            If itemParent Is Nothing Then Return (Nothing)
            Do Until isPageNode(itemParent)

                itemParent = itemParent.Parent

                If itemParent Is Nothing Then Return (Nothing)

            Loop

            If isPageNode(itemParent) Then
                currentPage = getPageFromNode(itemParent)
            Else
                currentPage = Nothing
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

        Return (currentPage)

    End Function

    ''' <summary>
    ''' Page nodes are keyed by the page sheet's GUID, so a deep Find on that key returns the first
    ''' match. visGetOrMakeGUID assigns a GUID if the page sheet has none yet.
    ''' </summary>
    Private Function findPageNode(ByVal visioPage As Visio.Page, ByVal tvw As TreeView) As TreeNode
        Dim matchingNodes As TreeNode() = Nothing
        Dim theNode As TreeNode = Nothing
        Try
            Dim uniqueID = visioPage.PageSheet.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)
            If tvw.Nodes.Count = 0 Then
                Return (Nothing)
            Else
                If uniqueID.Length > 0 Then
                    matchingNodes = tvw.Nodes.Find(uniqueID, True)
                    If matchingNodes.Count > 0 Then
                        Return (matchingNodes.First)
                    Else
                        Return (Nothing)
                    End If
                Else
                    Return (Nothing)
                End If
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        ' Reached only after an exception has been caught and reported.
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Searches only below the first root node, through the recursive item overload, which fills sn
    ''' by reference; Nothing means no match.
    ''' </summary>
    Private Overloads Function findShapeNode(ByVal itm As nicItem, ByVal tvw As TreeView) As TreeNode
        Dim sn As TreeNode = Nothing
        Try
            If tvw.Nodes.Count > 0 Then
                findShapeNode(tvw.Nodes(0).Nodes, itm, sn)
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        Return (sn)
    End Function

    ''' <summary>
    ''' Depth-first search. A master node whose name matches the product's master is expanded and
    ''' only its subtree is searched, which ends the scan of the current level. A product node with
    ''' a matching part number is returned if it is a leaf; otherwise its children are searched. The
    ''' loop stops as soon as shapeNode is set.
    ''' </summary>
    Private Overloads Sub findShapeNode(ByVal treeNodes As TreeNodeCollection, ByVal prd As nicProduct, ByRef shapeNode As TreeNode)
        Dim currentNode As TreeNode

        Try
            For Each currentNode In treeNodes
                If isMasterNode(currentNode) Then
                    Dim mst As nicMaster = CType(currentNode.Tag, nicMaster)
                    If mst.Name = prd.MasterName Then
                        currentNode.Expand()
                        findShapeNode(currentNode.Nodes, prd, shapeNode)
                        Exit Sub
                    End If
                ElseIf isProductNode(currentNode) Then
                    Dim pd As nicProduct = CType(currentNode.Tag, nicProduct)
                    ' A node part number that is empty or Nothing is excluded, because VB compares
                    ' Nothing as equal to an empty string.
                    If prd IsNot Nothing AndAlso (Not pd.PartNumber = "" And _
                        pd.PartNumber = prd.PartNumber) Then
                        If currentNode.GetNodeCount(True) = 0 Then
                            shapeNode = currentNode
                            Exit Sub
                        Else
                            findShapeNode(currentNode.Nodes, prd, shapeNode)
                        End If
                    End If
                End If
                findShapeNode(currentNode.Nodes, prd, shapeNode)
                If shapeNode IsNot Nothing Then Exit Sub
            Next
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same search as the product overload, matched on the item's master name and its product's
    ''' part number. Only product nodes assign shapeNode, so an item whose product is Nothing never
    ''' yields a node.
    ''' </summary>
    Private Overloads Sub findShapeNode(ByVal treeNodes As TreeNodeCollection, ByVal itm As nicItem, ByRef shapeNode As TreeNode)

        Dim currentNode As TreeNode

        Try
            For Each currentNode In treeNodes
                If isMasterNode(currentNode) Then
                    Dim mst As nicMaster = CType(currentNode.Tag, nicMaster)
                    If mst.Name = itm.NICMaster.Name Then
                        currentNode.Expand()
                        findShapeNode(currentNode.Nodes, itm, shapeNode)
                        Exit Sub
                    End If
                ElseIf isProductNode(currentNode) Then
                    Dim pd As nicProduct = CType(currentNode.Tag, nicProduct)
                    If itm.NICProduct IsNot Nothing AndAlso (Not pd.PartNumber = "" And _
                        pd.PartNumber = itm.NICProduct.PartNumber) Then
                        If currentNode.GetNodeCount(True) = 0 Then
                            shapeNode = currentNode
                            Exit Sub
                        Else
                            findShapeNode(currentNode.Nodes, itm, shapeNode)
                        End If
                    End If
                End If
                findShapeNode(currentNode.Nodes, itm, shapeNode)
                If shapeNode IsNot Nothing Then Exit Sub
            Next
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches node keys rather than tags through a deep Find. An empty GUID returns Nothing
    ''' without searching.
    ''' </summary>
    Private Overloads Function findShapeNode(ByVal shapeGuid As String, ByVal tvw As TreeView) As TreeNode
        Dim currentItemNodes As TreeNode()
        Try
            If shapeGuid.Length > 0 Then
                currentItemNodes = tvw.Nodes.Find(shapeGuid, True)
                If currentItemNodes.Count > 0 Then Return (currentItemNodes.First)
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Tag-based variant: compares the GUID string with each shape node's tag, depth-first, and
    ''' stops at the first match.
    ''' </summary>
    Private Overloads Sub findShapeNode(ByVal treeNodes As TreeNodeCollection, ByVal shapeGuid As String, ByRef shapeNode As TreeNode)
        Dim currentNode As TreeNode

        Try
            For Each currentNode In treeNodes
                If isShapeNode(currentNode) Then
                    If shapeGuid = CType(currentNode.Tag, String) Then
                        shapeNode = currentNode : Exit Sub
                    End If
                End If
                findShapeNode(currentNode.Nodes, shapeGuid, shapeNode)
                If shapeNode IsNot Nothing Then Exit Sub
            Next
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A node counts as a page node if its tag is a Page object, or a string equal to the GUID of
    ''' some page in the drawing's document. String tags cost a scan over all pages, and
    ''' visGetOrMakeGUID may give a GUID to a page sheet that lacked one.
    ''' </summary>
    Private Function isPageNode(ByVal theNode As TreeNode) As Boolean

        If theNode IsNot Nothing AndAlso TypeOf (theNode.Tag) Is Visio.Page Then
            Return (True)
        End If

        If theNode IsNot Nothing AndAlso TypeOf (theNode.Tag) Is String Then
            For Each currentPage As Visio.Page In theDrawing.Document.Pages
                If currentPage.PageSheet.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID) = theNode.Tag.ToString Then
                    Return (True)
                End If
            Next
            Return (False)
        End If

        Return (False)
    End Function

    ''' <summary>
    ''' Shape nodes and item nodes use the same test.
    ''' </summary>
    Private Function isShapeNode(ByVal theNode As TreeNode) As Boolean
        Return (isItemNode(theNode))
    End Function

    Private Function isMasterNode(ByVal theNode As TreeNode) As Boolean
        If theNode IsNot Nothing Then
            If TypeOf theNode.Tag Is nicMaster Then Return True
        End If
        Return (False)
    End Function

    ''' <summary>
    ''' True for a nicItem tag, or for a string tag equal to some drawing item's UniqueID or to the
    ''' decimal ID of its shape, so both GUID tags and numeric ID tags are recognised.
    ''' </summary>
    Private Function isItemNode(ByVal theNode As TreeNode) As Boolean
        If theNode IsNot Nothing Then
            If TypeOf theNode.Tag Is nicItem Then
                Return True
            ElseIf TypeOf (theNode.Tag) Is String Then
                If theDrawing.Items.Any(Function(itm) (itm.UniqueID = theNode.Tag.ToString) _
                                     OrElse (itm.Shape.ID.ToString = theNode.Tag.ToString)
                                     ) Then Return (True)
            End If
        End If
        Return (False)
    End Function

    Private Function isProductNode(ByVal theNode As TreeNode) As Boolean
        If theNode IsNot Nothing Then
            If TypeOf theNode.Tag Is nicProduct Then Return True
        End If
        Return (False)
    End Function

    ''' <summary>
    ''' Rebuilds parentNode's children in item-position order. Each child is keyed by its position,
    ''' detached, and re-added in key order. Layout stays suspended until the Finally block, which
    ''' also runs on the early Exit Sub paths.
    ''' </summary>
    Private Sub reorderChildren(ByVal parentNode As TreeNode, ByVal recurse As Boolean)

        If parentNode Is Nothing Then Exit Sub


        Try
            ' Keys are compared as strings, so positions are padded to three digits to sort
            ' numerically: 7 becomes "007" and 12 becomes "012", so "007" comes first. Only the
            ' last three digits survive, so 1234 becomes "234".
            Dim newCollection As New SortedList(StringComparer.OrdinalIgnoreCase, 0)
            Dim parentPage As Visio.Page
            Dim itemPage As Visio.Page
            Dim currentItem As nicItem
            Dim parentShape As Visio.Shape
            parentNode.TreeView.SuspendLayout()
            Dim parentItem As nicItem = Nothing

            ' For a shape parent, the page is found by climbing the tree, and the matching drawing
            ' item, if any, decides how child keys are formed.
            If isShapeNode(parentNode) Then
                parentPage = findPageContainingItem(parentNode)
                If parentPage Is Nothing Then Exit Sub
                parentShape = parentPage.Shapes.ItemU("*" & CStr(parentNode.Tag))
                If theDrawing.Items.Any(Function(itm) itm.UniqueID = CStr(parentNode.Tag) OrElse _
                           itm.Shape.ID.ToString = CStr(parentNode.Tag)) Then
                    parentItem = theDrawing.Items.First(Function(itm) itm.UniqueID = CStr(parentNode.Tag) OrElse _
                        itm.Shape.ID.ToString = CStr(parentNode.Tag))
                Else
                    ' If no drawing item matches the parent tag, the whole tree is rebuilt, and
                    ' this reorder continues with parentItem set to Nothing.
                    SyncTreeWithDrawing(True, False)
                End If

            Else
                ' Any parent that is not a shape node is treated as a page node, and its tag is
                ' cast to Page.
                parentPage = CType(parentNode.Tag, Visio.Page)
            End If

            Dim cancelFromLabel As Boolean = False
            Try
                For Each currentNode As TreeNode In parentNode.Nodes
                    itemPage = findPageContainingItem(currentNode)
                    Dim currentShape As Visio.Shape = itemPage.Shapes.ItemU("*" & CStr(currentNode.Tag))
                    If theDrawing.Items.Any(Function(itm) itm.UniqueID = CStr(currentNode.Tag) OrElse _
                              itm.Shape.ID.ToString = CStr(currentNode.Tag)) Then
                        currentItem = theDrawing.Items.First(Function(itm) itm.UniqueID = CStr(currentNode.Tag) OrElse _
                            itm.Shape.ID.ToString = CStr(currentNode.Tag))
                    Else
                        ' A child with no matching drawing item gets a new nicItem built from its
                        ' shape, so it still has a position to sort by.
                        currentItem = New nicItem(theDrawing, currentShape)
                    End If
                    Dim nodeKey As String
                    ' At page level, or with no parent item, Position drives the key. Under an
                    ' item, a Position of 0 or less falls back to UPosition and sets the flag that
                    ' reverses insertion order.
                    If parentItem Is Nothing Then
                        nodeKey = Strings.Right("00" & currentItem.Position.ToString, 3)
                    ElseIf currentItem.Position > 0 Then
                        nodeKey = Strings.Right("00" & currentItem.Position.ToString, 3)
                    Else
                        nodeKey = Strings.Right("00" & currentItem.UPosition.ToString, 3)
                        cancelFromLabel = True
                    End If
                    ' On a key collision, the child is keyed by its shape ID instead. If that key
                    ' is also taken, the child is not collected, so it stays in place while the
                    ' collected siblings are re-added after it.
                    If Not newCollection.ContainsKey(nodeKey) Then
                        newCollection.Add(nodeKey, currentNode)
                    ElseIf Not newCollection.ContainsKey(currentShape.ID.ToString) Then
                        newCollection.Add(currentShape.ID.ToString, currentNode)
                    End If
                Next
            Catch ex As Exception
                LogException(ex)
                DisplayException(Globals.ThisAddIn.Application, ex)
            End Try

            ' All collected nodes are detached first, then re-added in ascending key order, or
            ' descending when any child used UPosition. Shape-ID keys sort among the padded keys
            ' as strings, for example "012" < "57" < "600".
            If newCollection.Count > 0 Then
                For i As Integer = 0 To newCollection.Count - 1
                    CType(newCollection.GetByIndex(i), TreeNode).Remove()
                Next
                If Not cancelFromLabel Then
                    For i As Integer = 0 To newCollection.Count - 1
                        Dim sortedNode As TreeNode = CType(newCollection.GetByIndex(i), TreeNode)
                        parentNode.Nodes.Add(sortedNode)
                        ' With recurse set, each re-added node's own subtree is reordered as well.
                        If recurse Then reorderChildNodes(sortedNode)
                    Next
                Else
                    For i As Integer = newCollection.Count - 1 To 0 Step -1
                        Dim sortedNode As TreeNode = CType(newCollection.GetByIndex(i), TreeNode)
                        parentNode.Nodes.Add(sortedNode)
                        If recurse Then reorderChildNodes(sortedNode)
                    Next
                End If
            End If

        Catch ex As ApplicationException
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        Finally
            parentNode.TreeView.ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Visits children from last to first, reordering each child's own children and then descending
    ''' into it. Because reorderChildren with recurse also descends, deeper levels can be visited
    ''' more than once.
    ''' </summary>
    Private Sub reorderChildNodes(ByVal nod As TreeNode)
        Try
            ' A node that has been detached from its tree has no TreeView, so it is skipped.
            If nod.TreeView Is Nothing Then Exit Sub
            nod.TreeView.SuspendLayout()
            For i As Integer = nod.GetNodeCount(False) - 1 To 0 Step -1
                Try
                    Dim theNode As TreeNode = nod.Nodes(i)
                    reorderChildren(theNode, True)
                    reorderChildNodes(theNode)
                Catch ex As ApplicationException
                    LogException(ex)
                    DisplayException(Globals.ThisAddIn.Application, ex)
                End Try
            Next
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        nod.TreeView.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Adds one leaf under the page node for a recognised shape, unless a node keyed by the shape's
    ''' GUID already exists anywhere in the tree. The text is the item description plus the shape ID
    ''' in brackets, for example "Valve [42]", and the node uses image index 2 when selected or not.
    ''' </summary>
    Private Sub addShapeNodes(ByVal currentShape As Visio.Shape, ByVal pageNode As TreeNode)

        Dim currentNode As TreeNode
        Dim currentItem As nicItem
        Dim uniqueId As String

        Try

            Dim shapeGuid As String
            If theDrawing.IsNicShape(currentShape) Then
                shapeGuid = currentShape.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)
                If theDrawing.Items.Any(Function(itm) itm.UniqueID = shapeGuid OrElse _
                                     itm.Shape.ID.ToString = shapeGuid) Then
                    currentItem = theDrawing.Items.First(Function(itm) itm.UniqueID = shapeGuid OrElse _
                                     itm.Shape.ID.ToString = shapeGuid)
                    uniqueId = currentItem.UniqueID
                    currentNode = findShapeNode(shapeGuid, pageNode.TreeView)
                    If currentNode Is Nothing Then
                        currentNode = pageNode.Nodes.Add(uniqueId, currentItem.FullDescription & " [" & currentItem.Shape.ID.ToString & "]")
                        currentNode.Tag = shapeGuid
                        currentNode.ImageIndex = 2
                        currentNode.SelectedImageIndex = currentNode.ImageIndex
                    End If
                Else
                    ' A recognised shape with no matching item triggers a tree refresh that keeps
                    ' existing nodes, instead of adding a node.
                    SyncTreeWithDrawing(False, False)
                End If
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Collects the drawing's items on this page into a SortedList keyed by display text, dropping
    ''' any repeat of the same text. It then adds them through addItemNode from the last key to the
    ''' first. Both loops stop once the drawing starts closing.
    ''' </summary>
    Private Sub addShapeNodesForPage(ByVal dwg As nicDrawing, ByVal currentPage As Visio.Page, ByVal pageNode As TreeNode)


        Try
            Dim currentShape As Visio.Shape

            Dim uniqueId As String
            Dim sortedItems As New SortedList
            Dim ItemEnumerator As IEnumerator
            Dim itemCount As Integer
            Dim theItem As nicItem = Nothing
            Dim previousItem As nicItem = Nothing

            ItemEnumerator = dwg.Items.GetEnumerator
            itemCount = dwg.Items.Count

            While ItemEnumerator.MoveNext And Not dwg.IsClosing
                theItem = DirectCast(ItemEnumerator.Current, nicItem)
                uniqueId = theItem.UniqueID

                ' Is compares COM object references, so only items whose page is this very page
                ' object are taken.
                If currentPage Is theItem.Page Then
                    currentShape = theItem.Shape
                    Dim currentNodeKey As String = theItem.FullDescription & " [" & currentShape.ID & "]"
                    If Not sortedItems.ContainsKey(currentNodeKey) Then
                        sortedItems.Add(currentNodeKey, theItem)
                    End If
                End If

            End While


            For i As Integer = sortedItems.Count - 1 To 0 Step -1
                If dwg.IsClosing Then Exit Sub
                theItem = DirectCast(sortedItems.GetByIndex(i), nicItem)
                Dim itemNode As TreeNode = Nothing
                addItemNode(theItem, pageNode, itemNode)
            Next
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    Private Sub RefreshToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RefreshToolStripMenuItem.Click
        ' The selector tab (the second, after the search) refreshes the product list as well as
        ' the explorer tree; any other tab refreshes only the tree.
        If tbcMain.SelectedIndex = 1 Then
            SyncProducts()
            SyncTreeWithDrawing(False, False)
        Else
            SyncTreeWithDrawing(False, False)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Shows the selected selector node in the property grid and picture box according to its tag
    ''' type. Any previous image is disposed before the box is cleared, so its resources are
    ''' released.
    ''' </summary>
    Private Sub tvwSelector_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwSelector.AfterSelect
        Try
            _selNode = e.Node
            If TypeOf (e.Node.Tag) Is String Then
                Dim nodeTag As String = CStr(e.Node.Tag)
                prgSelector.SelectedObject = nodeTag
                If pcbPoduct.Image IsNot Nothing Then
                    pcbPoduct.Image.Dispose()
                    pcbPoduct.Image = Nothing
                End If
                ' Each string-tag case leaves the handler once the grid shows the string and any
                ' image has been cleared.
                Select Case nodeTag
                    Case "Root"
                        Exit Sub
                    Case "Stencil"
                        For Each dcmnt As Visio.Document In visioApplication.Documents
                            If dcmnt.Title = e.Node.Text Then
                                Exit For
                            End If
                        Next
                        Exit Sub
                    Case "Prop.ProductLine"
                        Exit Sub
                    Case "Prop.Range"
                        Exit Sub
                    Case Else
                        Exit Sub
                End Select
            ElseIf TypeOf (e.Node.Tag) Is nicBand Then
                prgSelector.SelectedObject = DirectCast(e.Node.Tag, nicBand)
                If pcbPoduct.Image IsNot Nothing Then
                    pcbPoduct.Image.Dispose()
                    pcbPoduct.Image = Nothing

                End If
            ElseIf TypeOf (e.Node.Tag) Is nicGroup Then
                prgSelector.SelectedObject = DirectCast(e.Node.Tag, nicGroup)
                If pcbPoduct.Image IsNot Nothing Then
                    pcbPoduct.Image.Dispose()
                    pcbPoduct.Image = Nothing
                End If
            ElseIf TypeOf (e.Node.Tag) Is nicProduct Then
                Dim nicPd As nicProduct = DirectCast(e.Node.Tag, nicProduct)
                prgSelector.SelectedObject = nicPd
                ' If the product's stencil is not already open (compared by full path), it is
                ' opened read-only and docked. When the master's first shape has the
                ' Prop.PartNumber cell, its formula becomes an INDEX into that cell's format list,
                ' selecting the entry at the product's Index.
                If nicPd.Master IsNot Nothing Then
                    If Not visioApplication.Documents.Cast(Of Visio.Document).Any(Function(d) d.FullName = nicPd.Master.StencilFullName) Then
                        visioApplication.Documents.OpenEx(nicPd.Master.StencilFullName, Visio.VisOpenSaveArgs.visOpenRO Or Visio.VisOpenSaveArgs.visOpenDocked)
                    End If
                    Dim mstr = nicPd.Master.Master
                    If mstr.Shapes(1).CellExistsU("Prop.PartNumber", Visio.VisExistsFlags.visExistsAnywhere) <> 0 Then mstr.Shapes(1).Cells("Prop.PartNumber").FormulaU = "=INDEX(" & nicPd.Index & ",Prop.PartNumber.Format)"
                End If
                ' The master's picture is used when the product has none, and a failure while
                ' assigning the product image clears the box.
                If nicPd.Image Is Nothing Then
                    pcbPoduct.Image = nicPd.Master.Image
                Else
                    Try
                        pcbPoduct.Image = nicPd.Image
                    Catch ex As Exception
                        If pcbPoduct.Image IsNot Nothing Then
                            pcbPoduct.Image.Dispose()
                            pcbPoduct.Image = Nothing
                        End If
                    End Try
                End If
                Exit Sub
            ElseIf TypeOf (e.Node.Tag) Is nicMaster Then
                Dim nicMst As nicMaster = DirectCast(e.Node.Tag, nicMaster)


                ' A master's stencil is opened read-only and docked only when no open document
                ' already has that full name.
                If Not visioApplication.Documents.Cast(Of Visio.Document).Any(Function(d) d.FullName = nicMst.StencilFullName) Then
                    visioApplication.Documents.OpenEx(nicMst.StencilFullName, Visio.VisOpenSaveArgs.visOpenRO Or Visio.VisOpenSaveArgs.visOpenDocked)
                End If
                prgSelector.SelectedObject = nicMst

                Try
                    pcbPoduct.Image = nicMst.Image
                Catch ex As Exception
                    If pcbPoduct.Image IsNot Nothing Then
                        pcbPoduct.Image.Dispose()
                        pcbPoduct.Image = Nothing
                    End If
                End Try
                Exit Sub
            ElseIf TypeOf (e.Node.Tag) Is Visio.Master Then
                Dim nicMst As Visio.Master = DirectCast(e.Node.Tag, Visio.Master)
                prgSelector.SelectedObject = nicMst
                If pcbPoduct.Image IsNot Nothing Then
                    pcbPoduct.Image.Dispose()
                    pcbPoduct.Image = Nothing
                End If
                Exit Sub
            Else
                ' Any other tag shows an empty string in the grid and clears the picture.
                prgSelector.SelectedObject = ""
                If pcbPoduct.Image IsNot Nothing Then
                    pcbPoduct.Image.Dispose()
                    pcbPoduct.Image = Nothing
                End If
            End If
        Catch ex As Exception
            ' Exceptions here are only logged; unlike the other routines, no message is shown to
            ' the user.
            LogException(ex)
        End Try




    End Sub

#End Region

#End Region
End Class
