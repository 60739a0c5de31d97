' Builds and refreshes the panel's two trees inside Visio: a product selector grouped into product
' line, range, stencil and part-number prefix bands, and a drawing explorer of pages and items. It
' also collects the items under an explorer node. ProductsWorker loads the stencils' products and
' builds the four bands on its own thread without attaching them to any control; its completed
' handler then swaps them into the selector, and CompleteProducts does the same build
' synchronously. BOMWorker walks each page, adding missing nodes, moving items under their parent
' shapes and ordering children through Invoke, then reselects a node so AfterSelect refills the
' bill of materials. Each band builder polls AppEventSink.IsQuiting, and both workers also check
' the drawing's IsClosing, so they can stop early.
Imports Microsoft.Office.Interop.Visio
Imports System.Runtime.InteropServices
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class nicAnchorBar
    Inherits System.Windows.Forms.Form
#Region "Private components and variables"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind its DoWork, ProgressChanged,
    ''' RunWorkerCompleted and Disposed events. Its DoWork argument must be an Object array holding
    ''' the drawing, the selector tree, the list view and the product set, in that order.
    ''' </summary>
    Private WithEvents ProductsWorker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Drawing whose Items and Document back GetTreeItems, GetConnectedItems and CompleteProducts;
    ''' the band builders otherwise read the drawing passed to them.
    ''' </summary>
    Private WithEvents theDrawing As nicDrawing
#End Region
#Region "Private methods"
    ''' <summary>
    ''' Collects the nicItems under a tree node, with scope choosing what is taken: All takes items
    ''' and their direct child items, Parent takes only the items, and any other scope takes only
    ''' the child items. An item node stands for itself, a page node for its item nodes, and a node
    ''' without a parent for the item nodes of every page below it; any other node gives an empty
    ''' list. On an exception the error is logged and shown, and the items gathered so far are
    ''' returned.
    ''' </summary>
    Private Function GetTreeItems(ByVal node As TreeNode, ByVal scope As ItemScope) As List(Of nicItem)
        Dim foundItems As New List(Of nicItem) 'collection of items found in selected treenode
        Dim foundItem As nicItem 'temp item holder to push to collection
        If node Is Nothing Then Return foundItems 'exit if node is nothing 
        Dim bChildren As Boolean = False
        Dim bContained As Boolean = False
        Try
            ' Example: with ItemScope.Parent, bChildren stays False, so GetConnectedItems adds
            ' only the source item and never walks its child nodes; with the default scope the
            ' source is left out but its children go in.
            Select Case scope
                Case ItemScope.All
                    bChildren = True
                    bContained = True
                Case ItemScope.Parent
                    bContained = True
                Case Else
                    bChildren = True
            End Select
            If isItemNode(node) Then
                ' The Tag must hold the item's UniqueID string; a node whose Tag matches no
                ' drawing item is passed over and adds nothing.
                If theDrawing.Items.Any(Function(x) x.UniqueID = CStr(node.Tag)) Then
                    foundItem = theDrawing.Items.First(Function(x) x.UniqueID = CStr(node.Tag))
                    ' The item itself is added here only through GetConnectedItems' bIncludeSource
                    ' flag, which bContained feeds.
                    GetConnectedItems(node, bChildren, bContained, foundItems)
                End If
            ElseIf isPageNode(node) Then
                Dim shpPage As Page
                ' A page node's Tag may hold the Page itself or a name to look up in the
                ' document's Pages collection.
                If (TypeOf (node.Tag) Is Page) Then
                    shpPage = CType(node.Tag, Page)
                Else
                    shpPage = theDrawing.Document.Pages(node.Tag.ToString)
                End If

                For Each childNode As TreeNode In node.Nodes
                    If isItemNode(childNode) Then
                        If theDrawing.Items.Any(Function(x) x.UniqueID = CStr(childNode.Tag)) Then
                            foundItem = theDrawing.Items.First(Function(x) x.UniqueID = CStr(childNode.Tag))
                            ' The item is added before GetConnectedItems runs, so that call's
                            ' Contains check finds it and does not add it a second time.
                            If bContained Then foundItems.Add(foundItem)
                            GetConnectedItems(childNode, bChildren, bContained, foundItems)

                        End If
                    End If
                Next
            Else
                ' The root node is walked two levels down, pages and then their item nodes, with
                ' the same rules as a page node.
                If node.Parent Is Nothing Then
                    For Each childNode In node.Nodes
                        Dim shpPage As Page
                        If (TypeOf (childNode.Tag) Is Page) Then
                            shpPage = CType(childNode.Tag, Page)
                        Else
                            shpPage = theDrawing.Document.Pages(childNode.Tag.ToString)
                        End If
                        For Each secondChildNode As TreeNode In childNode.Nodes
                            If isItemNode(secondChildNode) Then
                                If theDrawing.Items.Any(Function(x) x.UniqueID = CStr(secondChildNode.Tag)) Then
                                    foundItem = theDrawing.Items.First(Function(x) x.UniqueID = CStr(secondChildNode.Tag))
                                    If bContained Then foundItems.Add(foundItem)
                                    GetConnectedItems(secondChildNode, bChildren, bContained, foundItems)

                                End If
                            End If

                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        Return foundItems ' return the collection
    End Function
    ''' <summary>
    ''' Adds the item tagged on shpNode to nicItems when bIncludeSource is set and, when bChildren
    ''' is set, the items of its direct child nodes, skipping any already in the list. A node with
    ''' no Tag, or a Tag matching no drawing item, ends the call without adding anything. Exceptions
    ''' are logged and shown here rather than passed back to GetTreeItems.
    ''' </summary>
    Private Sub GetConnectedItems(ByVal shpNode As TreeNode, ByVal bChildren As Boolean, ByVal bIncludeSource As Boolean, ByRef nicItems As List(Of nicItem))
        'Collect all items connected to nicItem shape
        Try
            If shpNode Is Nothing Then Exit Sub
            If shpNode.Tag Is Nothing Then Exit Sub

            'Get connected shapes
            'get nicItem from id
            Dim nicItem As nicItem = Nothing
            If theDrawing.Items.Any(Function(x) x.UniqueID = CStr(shpNode.Tag)) Then
                nicItem = theDrawing.Items.First(Function(x) x.UniqueID = CStr(shpNode.Tag))
            Else
                Exit Sub
            End If

            ' The Contains check keeps an item already in the list, such as one GetTreeItems has
            ' just added, from appearing twice.
            If bIncludeSource And Not nicItems.Contains(nicItem) Then nicItems.Add(nicItem)

            If bChildren Then
                For Each childNode In shpNode.Nodes
                    ' Recursing with bChildren False stops the walk after one level, so grandchild
                    ' nodes are never reached; bIncludeSource True adds each child even when the
                    ' caller left the source out.
                    GetConnectedItems(childNode, False, True, nicItems)
                Next
            End If

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the part-number band: a root node tagged with a ByPartNumber nicBand, one group node
    ''' per prefix in ListOfPrefixes and, under each, one node per product. Image index 0 marks the
    ''' band, 1 a group and 3 a product. Each SelectedImageIndex is set equal to its ImageIndex so
    ''' the icon does not change on selection. Building stops early when the add-in reports it is
    ''' quitting, and on an exception the partial tree is returned after logging.
    ''' </summary>
    Private Function GetNodeByPrefix(dwg As nicDrawing) As TreeNode
        Dim nodePrefix As TreeNode = Nothing
        Try
            Dim theBand As New nicBand()
            theBand.GroupType = Common.GroupType.ByPartNumber
            nodePrefix = New TreeNode(theBand.Name, 0, 0)
            nodePrefix.SelectedImageIndex = nodePrefix.ImageIndex
            nodePrefix.Tag = theBand
            Dim prefixEnumerator As IEnumerator = dwg.ListOfPrefixes.GetEnumerator
            While prefixEnumerator.MoveNext And Not Globals.ThisAddIn.AppEventSink.IsQuiting
                Dim Prefix As KeyValuePair(Of String, SortedList(Of String, nicProduct)) = CType(prefixEnumerator.Current, KeyValuePair(Of String, SortedList(Of String, nicProduct)))
                Dim nPrefixGroup As TreeNode = Nothing

                ' Prefixes of zero or one character get no group node, so their products are left
                ' out of this band; for example keys "A" and "AB" yield only the "AB" group.
                If Prefix.Key.Length > 1 Then
                    nPrefixGroup = nodePrefix.Nodes.Add(Prefix.Key, Prefix.Key, 1)
                    nPrefixGroup.SelectedImageIndex = nPrefixGroup.ImageIndex
                    Dim prefixGroup As New nicGroup
                    ' Every group shares the root's band, whose Items count rises by one per group
                    ' added. Writing the band back into the root's Tag keeps that tag holding the
                    ' updated count, so with two prefixes kept the band ends two above its
                    ' starting count.
                    prefixGroup.Band = CType(nodePrefix.Tag, nicBand)
                    prefixGroup.Band.Items = prefixGroup.Band.Items + 1
                    nodePrefix.Tag = prefixGroup.Band
                    prefixGroup.Name = Prefix.Key
                    Dim prodList As SortedList(Of String, nicProduct) = Prefix.Value
                    ' A group's Items is the number of products under it, while the band's Items
                    ' counts groups.
                    prefixGroup.Items = prodList.Count
                    nPrefixGroup.Tag = prefixGroup

                    Dim prodEnumerator As IEnumerator = prodList.GetEnumerator
                    While prodEnumerator.MoveNext And Not Globals.ThisAddIn.AppEventSink.IsQuiting
                        Dim PartNumber As KeyValuePair(Of String, nicProduct) = CType(prodEnumerator.Current, KeyValuePair(Of String, nicProduct))
                        Dim sPN As String = PartNumber.Key
                        Dim prod As nicProduct = PartNumber.Value
                        Dim nPartNumber As TreeNode = Nothing


                        ' Product nodes are keyed by the product's PartNumber and labelled with
                        ' its full description.
                        nPartNumber = nPrefixGroup.Nodes.Add(prod.PartNumber, prod.FullDescription, 3)
                        nPartNumber.SelectedImageIndex = nPartNumber.ImageIndex
                        nPartNumber.Tag = prod
                    End While
                End If

            End While
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        Return nodePrefix
    End Function
    ''' <summary>
    ''' Builds the stencil band: one group per entry in ListOfStencils, one master node (image 2)
    ''' per master under it, and under each master the products whose MasterName equals that
    ''' master's key. Master nodes are keyed and labelled by the sorted-list key and tagged with the
    ''' nicMaster.
    ''' </summary>
    Private Function GetNodeByStencil(dwg As nicDrawing) As TreeNode
        Dim nodeStencil As TreeNode = Nothing
        Try

            Dim theBand As New nicBand()
            theBand.GroupType = Common.GroupType.ByStencil
            nodeStencil = New TreeNode(theBand.Name, 0, 0)
            nodeStencil.SelectedImageIndex = nodeStencil.ImageIndex
            nodeStencil.Tag = theBand

            'add folder nodes
            Dim stencilEnumerator As IEnumerator = dwg.ListOfStencils.GetEnumerator
            While stencilEnumerator.MoveNext And Not Globals.ThisAddIn.AppEventSink.IsQuiting

                Dim stencilEntry As KeyValuePair(Of String, SortedList(Of String, nicMaster)) = CType(stencilEnumerator.Current, KeyValuePair(Of String, SortedList(Of String, nicMaster)))
                Dim MasterList As SortedList(Of String, nicMaster) = stencilEntry.Value
                ' The first master supplies the stencil's name and title for the group. An entry
                ' with an empty master list makes First throw, which the Catch logs, leaving the
                ' band with the groups built so far.
                Dim firstMaster As nicMaster = MasterList.First.Value

                'create root node for stencil ie. 'Signals'
                Dim sTitle As String
                ' An empty StencilTitle falls back to StencilName for the label, while the group's
                ' key and nicGroup.Name always use StencilName.
                If firstMaster.StencilTitle.Length = 0 Then
                    sTitle = firstMaster.StencilName
                Else
                    sTitle = firstMaster.StencilTitle
                End If

                Dim nStencilGroup As TreeNode = Nothing
                Dim nMaster As TreeNode = Nothing

                nStencilGroup = nodeStencil.Nodes.Add(firstMaster.StencilName, sTitle, 1)
                nStencilGroup.SelectedImageIndex = nStencilGroup.ImageIndex
                Dim stencilGroup As New nicGroup
                stencilGroup.Band = CType(nodeStencil.Tag, nicBand)
                stencilGroup.Band.Items = stencilGroup.Band.Items + 1
                nodeStencil.Tag = stencilGroup.Band
                stencilGroup.Name = firstMaster.StencilName
                stencilGroup.Items = MasterList.Count
                nStencilGroup.Tag = stencilGroup

                'for each master in the dictionary, create a child node 
                Dim masterEnumerator As IEnumerator = MasterList.GetEnumerator
                While masterEnumerator.MoveNext And Not Globals.ThisAddIn.AppEventSink.IsQuiting

                    Dim Master As KeyValuePair(Of String, nicMaster) = CType(masterEnumerator.Current, KeyValuePair(Of String, nicMaster))
                    Dim MasterName As String = ""
                    MasterName = Master.Key
                    Dim iMaster As nicMaster = Master.Value

                    nMaster = nStencilGroup.Nodes.Add(MasterName, MasterName, 2)
                    nMaster.SelectedImageIndex = nMaster.ImageIndex


                    nMaster.Tag = iMaster

                    'create a sub node for each part number (no group collection)
                    'get all products contained in master
                    For Each Product In iMaster.Products
                        If Globals.ThisAddIn.AppEventSink.IsQuiting Then Exit For

                        ' Products whose MasterName differs from this key are skipped, so only the
                        ' master's own products become its children.
                        If MasterName = Product.MasterName Then

                            Dim nPartNumber As TreeNode = Nothing
                            ' Example label: FullDescription "Relay", Range "R" and ProductLine
                            ' "P" give "Relay - R : P".
                            nPartNumber = nMaster.Nodes.Add(Product.PartNumber, Product.FullDescription + " - " + Product.Range + " : " + Product.ProductLine, 3)
                            nPartNumber.SelectedImageIndex = nPartNumber.ImageIndex


                            nPartNumber.Tag = Product
                        End If
                    Next

                End While

            End While

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        Return nodeStencil

    End Function
    ''' <summary>
    ''' Builds the range band: one group per ListOfRanges key, then master nodes and product nodes
    ''' beneath. A master node is made only when a product's MasterName differs from the previous
    ''' product's, so products of one master must be next to each other in the list to share a node.
    ''' Master nodes show the master's FullDescription from ListOfMasters and are tagged with that
    ''' master.
    ''' </summary>
    Private Function GetNodeByRange(dwg As nicDrawing) As TreeNode
        Dim nodeRange As TreeNode = Nothing
        Try
            Dim theBand As New nicBand()
            theBand.GroupType = Common.GroupType.ByRange
            nodeRange = New TreeNode(theBand.Name, 0, 0)
            nodeRange.SelectedImageIndex = nodeRange.ImageIndex
            nodeRange.Tag = theBand
            Dim rangeEnumerator As IEnumerator = dwg.ListOfRanges.GetEnumerator
            While rangeEnumerator.MoveNext And Not Globals.ThisAddIn.AppEventSink.IsQuiting
                Dim Range As KeyValuePair(Of String, List(Of nicProduct)) = CType(rangeEnumerator.Current, KeyValuePair(Of String, List(Of nicProduct)))
                Dim nRangeGroup As TreeNode = Nothing
                Dim nMaster As TreeNode
                Dim sRange As String = Range.Key
                Dim prodList As List(Of nicProduct) = Range.Value
                nRangeGroup = nodeRange.Nodes.Add(sRange, sRange, 1)
                nRangeGroup.SelectedImageIndex = nRangeGroup.ImageIndex
                Dim rangeGroup As New nicGroup
                rangeGroup.Band = CType(nodeRange.Tag, nicBand)
                rangeGroup.Band.Items = rangeGroup.Band.Items + 1
                nodeRange.Tag = rangeGroup.Band
                rangeGroup.Name = sRange
                rangeGroup.Items = prodList.Count
                nRangeGroup.Tag = rangeGroup

                nMaster = Nothing
                Dim masterName As String = ""
                For Each Product In prodList
                    If Globals.ThisAddIn.AppEventSink.IsQuiting Then Exit For
                    ' Example: masters ordered A, A, B give nodes A and B; ordered A, B, A they
                    ' give A, B and a second A node.
                    If Not (Product.MasterName = masterName) Then
                        masterName = Product.MasterName
                        nMaster = nRangeGroup.Nodes.Add(masterName, dwg.ListOfMasters(masterName).FullDescription, 2)
                        nMaster.SelectedImageIndex = nMaster.ImageIndex
                        nMaster.Tag = dwg.ListOfMasters(masterName)
                    End If
                    Dim nProduct As TreeNode = Nothing
                    ' Label is the description, " -" and the product line, e.g. "Relay -P".
                    nProduct = nMaster.Nodes.Add(Product.PartNumber, Product.FullDescription + " -" + Product.ProductLine, 3)
                    nProduct.SelectedImageIndex = nProduct.ImageIndex
                    nProduct.Tag = Product
                Next

            End While

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        Return nodeRange
    End Function
    ''' <summary>
    ''' Builds the product line band in the same shape as the range band, grouping by
    ''' ListOfProductLines keys. The master change test lowercases both names, so "Valve" followed
    ''' by "VALVE" share one node, keyed by the first spelling seen.
    ''' </summary>
    Private Function GetNodeByProductLine(dwg As nicDrawing) As TreeNode
        Dim nodeProductLine As TreeNode = Nothing
        Try

            Dim theBand As New nicBand()
            theBand.GroupType = Common.GroupType.ByProductLine
            nodeProductLine = New TreeNode(theBand.Name, 0, 0)
            nodeProductLine.SelectedImageIndex = nodeProductLine.ImageIndex
            nodeProductLine.Tag = theBand
            'Group products by ProductLine
            Dim productLineEnumerator As IEnumerator
            Dim nProductLine As TreeNode = Nothing
            productLineEnumerator = dwg.ListOfProductLines.GetEnumerator
            While productLineEnumerator.MoveNext And Not Globals.ThisAddIn.AppEventSink.IsQuiting
                Dim ProductLine As KeyValuePair(Of String, List(Of nicProduct)) = CType(productLineEnumerator.Current, KeyValuePair(Of String, List(Of nicProduct)))
                Dim sProductLine As String = ProductLine.Key
                Dim prodList As List(Of nicProduct) = ProductLine.Value
                nProductLine = nodeProductLine.Nodes.Add(sProductLine, sProductLine, 1)
                nProductLine.SelectedImageIndex = nProductLine.ImageIndex
                Dim productLineGroup As New nicGroup
                productLineGroup.Band = CType(nodeProductLine.Tag, nicBand)
                productLineGroup.Band.Items = productLineGroup.Band.Items + 1
                nodeProductLine.Tag = productLineGroup.Band
                productLineGroup.Name = sProductLine
                productLineGroup.Items = prodList.Count
                nProductLine.Tag = productLineGroup

                Dim nMaster As TreeNode = Nothing
                'Get the unique masters contained in product range
                Dim masterName As String = ""
                For Each Product In prodList
                    If Globals.ThisAddIn.AppEventSink.IsQuiting Then Exit For
                    If Not Product.MasterName.ToLower.Equals(masterName.ToLower) Then
                        masterName = Product.MasterName
                        nMaster = nProductLine.Nodes.Add(masterName, dwg.ListOfMasters(masterName).FullDescription, 2)
                        nMaster.SelectedImageIndex = nMaster.ImageIndex
                        nMaster.Tag = theDrawing.ListOfMasters(masterName)
                    End If

                    Dim nProduct As TreeNode = Nothing
                    ' Label is the description, " - " and the range, e.g. "Relay - R".
                    nProduct = nMaster.Nodes.Add(Product.PartNumber, Product.FullDescription + " - " + Product.Range, 3)
                    nProduct.SelectedImageIndex = nProduct.ImageIndex
                    nProduct.Tag = Product
                Next

            End While
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
        Return nodeProductLine
    End Function

    Private Sub ProductsWorker_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProductsWorker.Disposed
        Console.Write(e.ToString)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread: loads the products of the drawing's stencils, then builds the
    ''' four bands in the order product line, range, stencil, prefix, reporting 10 through 50
    ''' percent as each stage ends. Before each stage the drawing and the add-in are checked again,
    ''' and a failed check sets Cancel and skips that stage. As Cancel is never put back to False,
    ''' the completed handler then discards the whole run. The bands are built without being
    ''' attached to any TreeView and handed back in e.Result for attaching.
    ''' </summary>
    Private Sub ProductsWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ProductsWorker.DoWork
        'load product structure in background
        Try
            ' Expected argument layout: 0 drawing, 1 selector TreeView, 2 list ListView, 3
            ' nicProducts; any other layout makes a cast fail into the Catch.
            Dim args As Object() = CType(e.Argument, Object())
            e.Cancel = False
            Dim workerDrawing As nicDrawing = CType(args(0), nicDrawing)
            Dim docStencils As Array
            Dim trvSelector As TreeView = CType(args(1), TreeView)
            Dim lvwList As ListView = CType(args(2), ListView)
            Dim products As nicProducts = CType(args(3), nicProducts)
            If Not workerDrawing.IsClosing And Globals.ThisAddIn.AppEventSink.IsQuiting = False Then
                ' Layout of both controls stays suspended until RunWorkerCompleted has attached
                ' the new bands and resumes it.
                trvSelector.SuspendLayout()
                lvwList.SuspendLayout()
                docStencils = workerDrawing.GetStencilNames(workerDrawing.Document)
                ' The args array itself is passed as UserState, so ProgressChanged sees the same
                ' index layout.
                ProductsWorker.ReportProgress(10, args)

                products.AddProducts(docStencils)
            Else
                e.Cancel = True
            End If

            ' Result layout, read by RunWorkerCompleted: 0 drawing, 1 selector, 2 list, 3 product
            ' set, 4 to 7 the product line, range, stencil and prefix bands. New Object(7) gives
            ' eight slots, indices 0 to 7.
            Dim workerResults() As Object = New Object(7) {}
            workerResults(0) = args(0)
            workerResults(1) = trvSelector
            workerResults(2) = lvwList
            ' Slot 3 takes the add-in's global product set rather than args(3).
            workerResults(3) = Globals.ThisAddIn.Products

            If Not workerDrawing.IsClosing And Globals.ThisAddIn.AppEventSink.IsQuiting = False Then
                workerResults(4) = GetNodeByProductLine(workerDrawing)
                ProductsWorker.ReportProgress(20, args)

            Else
                e.Cancel = True
            End If

            If Not workerDrawing.IsClosing And Globals.ThisAddIn.AppEventSink.IsQuiting = False Then
                workerResults(5) = GetNodeByRange(workerDrawing)
                ProductsWorker.ReportProgress(30, args)

            Else
                e.Cancel = True
            End If

            If Not workerDrawing.IsClosing And Globals.ThisAddIn.AppEventSink.IsQuiting = False Then
                workerResults(6) = GetNodeByStencil(workerDrawing)
                ProductsWorker.ReportProgress(40, args)

            Else
                e.Cancel = True
            End If

            If Not workerDrawing.IsClosing And Globals.ThisAddIn.AppEventSink.IsQuiting = False Then
                workerResults(7) = GetNodeByPrefix(workerDrawing)
                ProductsWorker.ReportProgress(50, args)

                ' Result is set only when the last stage ran, so a run stopped at any stage hands
                ' back no bands.
                e.Result = workerResults
            Else
                e.Cancel = True
            End If


        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Signature for marshalling reorderChildren onto the tree's thread through Invoke, taking the
    ''' node whose children are ordered and whether to recurse.
    ''' </summary>
    Private Delegate Sub ReorderDelegate(ByVal parentNode As TreeNode, ByVal recurse As Boolean)

    ''' <summary>
    ''' Brings the explorer tree in line with the drawing page by page on the worker thread. Pages
    ''' without a node get one with their shape nodes, existing page nodes get nodes for new items
    ''' only, then items are moved under their parent shapes and children reordered. Every change to
    ''' the tree goes through Invoke on the tree's thread, while items are collected on the worker
    ''' thread. The run ends by selecting the node whose bill of materials should show, which
    ''' refills the list through AfterSelect.
    ''' </summary>
    Private Sub BOMWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BOMWorker.DoWork
        'load drawing explorer structure in background
        Try
            ' The argument array is laid out as 1 drawing, 2 tree view, 3 root node, 4 selected
            ' node, 5 all, 6 active page, 7 copy flag and 8 bill of materials list.
            Dim args As Object() = CType(e.Argument, Object())
            e.Cancel = False
            Dim workerDrawing As nicDrawing = CType(args(1), nicDrawing)
            Dim trvExplorer As TreeView = CType(args(2), TreeView)
            Dim rootNode As TreeNode = CType(args(3), TreeNode)
            Dim selectedNode As TreeNode = CType(args(4), TreeNode)
            Dim activePage As Page = CType(args(6), Page)
            ' Until the tree has a window handle of its own (and while the panel is still making
            ' its own), Mono runs Invoke on the calling thread, so the tree's handle is first made
            ' on the panel's thread, where BeginInvoke always posts. A panel closed meanwhile
            ' stops the run.
            If Not trvExplorer.IsHandleCreated Then
                ' EndInvoke blocks the worker until the posted lambda has run. Reading Handle
                ' inside the lambda forces the tree's handle to be created on the panel's thread;
                ' the local exists only to make that read.
                Me.EndInvoke(Me.BeginInvoke(New MethodInvoker(Sub()
                                                                  If trvExplorer.IsDisposed Then Exit Sub
                                                                  Dim treeHandle As IntPtr = trvExplorer.Handle
                                                              End Sub)))
            End If
            ' A tree disposed before or during that wait ends the run as cancelled, so no Invoke
            ' is made on a disposed control.
            If trvExplorer.IsDisposed Then
                e.Cancel = True
                Exit Sub
            End If

            For Each workerPage As Page In workerDrawing.Document.Pages
                ' Checked before each page, so closing the drawing or quitting stops the run
                ' between pages, leaving the pages done so far in the tree.
                If workerDrawing.IsClosing Or Globals.ThisAddIn.AppEventSink.IsQuiting Then
                    e.Cancel = True
                    Exit Sub
                End If
                ' A page node is keyed by its page sheet's unique ID, as HandlePageAdded adds it.
                ' A page that already has its node keeps it and its item nodes, and only items
                ' without a node are added to it.
                Dim pageNode As TreeNode = findPageNode(workerPage, trvExplorer)
                ' Items are collected before any node work so that addShapeNodesForPage and the
                ' Items query below see this page's items.
                workerDrawing.CollectItems(workerPage)
                If pageNode Is Nothing Then
                    ' Invoke calls Nodes.Add(key, text, imageIndex, selectedImageIndex) on the
                    ' tree's thread and returns the new node. visGetOrMakeGUID returns the page
                    ' sheet's GUID, creating one if it has none, so the key stays the same from
                    ' run to run.
                    pageNode = trvExplorer.Invoke(New AddDelegate(AddressOf rootNode.Nodes.Add), New Object() {workerPage.PageSheet.UniqueID(VisUniqueIDArgs.visGetOrMakeGUID), workerPage.Name, 1, 1})
                    pageNode.Tag = workerPage
                    addShapeNodesForPage(workerDrawing, workerPage, pageNode)
                Else
                    ' ToList takes a copy of this page's items before any node is added for them.
                    For Each pageItem As nicItem In workerDrawing.Items.Where(Function(x) x.Page Is workerPage).ToList
                        If findShapeNode(pageItem.UniqueID, trvExplorer) Is Nothing Then
                            Dim itemNode As TreeNode = Nothing
                            addItemNode(pageItem, pageNode, itemNode)
                        End If
                    Next
                End If

                ' An item added before its parent shape's node stands under the page; it is moved,
                ' with its own children, under the parent's node.
                For Each itemNode As TreeNode In pageNode.Nodes.Cast(Of TreeNode).ToList
                    ' The loop runs over a ToList copy of the page's nodes, because moving a node
                    ' out of pageNode.Nodes while enumerating the live collection would break the
                    ' enumeration. A node with no matching item, or whose item has no
                    ' ParentUniqueID, stays under the page.
                    Dim nodeItem As nicItem = workerDrawing.Items.FirstOrDefault(Function(x) x.UniqueID = CStr(itemNode.Tag))
                    If nodeItem Is Nothing OrElse String.IsNullOrEmpty(nodeItem.ParentUniqueID) Then Continue For
                    Dim parentNode As TreeNode = findShapeNode(nodeItem.ParentUniqueID, trvExplorer)
                    ' An item whose parent has no node yet stays under the page. The pageNode test
                    ' keeps a node from being removed and re-added under the page it already sits
                    ' under.
                    If parentNode Is Nothing OrElse parentNode Is pageNode Then Continue For
                    ' Remove detaches the node together with its subtree, and the next Invoke
                    ' attaches that whole subtree under the parent's node.
                    trvExplorer.Invoke(New RemoveDelegate(AddressOf itemNode.Remove))
                    trvExplorer.Invoke(New AddNodeDelegate(AddressOf parentNode.Nodes.Add), New Object() {itemNode})
                Next

                ' Each item node has its children put in order, and theirs in turn.
                For Each itemNode As TreeNode In pageNode.Nodes
                    ' Only nodes left directly under the page are passed; the True flag lets
                    ' reorderChildren reach the deeper levels.
                    trvExplorer.Invoke(New ReorderDelegate(AddressOf reorderChildren), New Object() {itemNode, True})
                Next
                ' Only the page that was active when the run started is expanded; other pages keep
                ' their expanded state.
                If workerPage Is activePage Then trvExplorer.Invoke(New ExpandDelegate(AddressOf pageNode.Expand))
            Next

            If workerDrawing.IsClosing Or Globals.ThisAddIn.AppEventSink.IsQuiting Then
                e.Cancel = True
                Exit Sub
            End If
            ' The root is expanded only once every page is done, and only when the run was not
            ' stopped.
            trvExplorer.Invoke(New ExpandDelegate(AddressOf rootNode.Expand))

            ' The bill of materials is filled again for the node selected when the run started, or
            ' for the node now under its key when a full run replaced it, else for the root.
            Dim bomNode As TreeNode = rootNode
            If selectedNode IsNot Nothing Then
                ' A node still attached to this tree is used as it is; one detached by a full
                ' rebuild is looked up by its Name, the key its replacement shares.
                If selectedNode.TreeView Is trvExplorer Then
                    bomNode = selectedNode
                ElseIf findShapeNode(selectedNode.Name, trvExplorer) IsNot Nothing Then
                    bomNode = findShapeNode(selectedNode.Name, trvExplorer)
                End If
            End If
            ' Setting SelectedNode to the node already selected raises no AfterSelect in Windows
            ' Forms, so that case calls the handler directly to still refill the list.
            trvExplorer.Invoke(New MethodInvoker(Sub()
                                                     If trvExplorer.SelectedNode Is bomNode Then
                                                         tvwExplorer_AfterSelect(trvExplorer, New TreeViewEventArgs(bomNode))
                                                     Else
                                                         trvExplorer.SelectedNode = bomNode
                                                     End If
                                                 End Sub))

            ' RunWorkerCompleted reads 1 drawing, 2 tree view, 7 copy flag and 8 list from the
            ' arguments handed back.
            e.Result = args
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    Private Sub ProductsWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles ProductsWorker.ProgressChanged
        ' UserState is the DoWork argument array, so indices 0 to 2 hold the drawing, selector
        ' tree and list.
        Dim args As Object() = CType(e.UserState, Object())
        Try

            Dim worker_Drawing As nicDrawing = CType(args(0), nicDrawing)
            Dim worker_Selector As TreeView = CType(args(1), TreeView)
            Dim worker_List As ListView = CType(args(2), ListView)

        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs once DoWork returns. A cancelled run exits before e.Result is read, since reading
    ''' Result of a cancelled run throws. Otherwise the selector is cleared, the four bands are
    ''' added as roots in the order product line, range, stencil, prefix, and the layout suspended
    ''' in DoWork is resumed on both controls.
    ''' </summary>
    Private Sub ProductsWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ProductsWorker.RunWorkerCompleted
        Try
            If e.Cancelled Then
                Exit Sub
            Else
                ' Result is Nothing when DoWork's Catch ran before the last stage; the selector
                ' then keeps its old nodes.
                If Not e.Result Is Nothing Then
                    Dim results() As Object = CType(e.Result, Object())
                    Dim worker_Drawing As nicDrawing = CType(results(0), nicDrawing)
                    Dim worker_Selector As TreeView = CType(results(1), TreeView)
                    Dim worker_List As ListView = CType(results(2), ListView)
                    Dim worker_Products As nicProducts = CType(results(3), nicProducts)
                    Dim nProdline As TreeNode = CType(results(4), TreeNode)
                    Dim nRange As TreeNode = CType(results(5), TreeNode)
                    Dim nStencil As TreeNode = CType(results(6), TreeNode)
                    Dim nPrefix As TreeNode = CType(results(7), TreeNode)
                    ' Clearing first keeps a rerun from leaving a second set of bands in the
                    ' selector.
                    worker_Selector.Invoke(New ClearDelegate(AddressOf worker_Selector.Nodes.Clear))
                    worker_Selector.Invoke(New AddNodeDelegate(AddressOf worker_Selector.Nodes.Add), {nProdline})
                    worker_Selector.Invoke(New AddNodeDelegate(AddressOf worker_Selector.Nodes.Add), {nRange})
                    worker_Selector.Invoke(New AddNodeDelegate(AddressOf worker_Selector.Nodes.Add), {nStencil})
                    worker_Selector.Invoke(New AddNodeDelegate(AddressOf worker_Selector.Nodes.Add), {nPrefix})
                    worker_Selector.Invoke(New ResumeLayoutDelegate(AddressOf worker_Selector.ResumeLayout), {True})
                    worker_List.Invoke(New ResumeLayoutDelegate(AddressOf worker_List.ResumeLayout), {True})
                End If
            End If
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the same four bands from theDrawing on the calling thread and adds them to
    ''' tvwSelector in the worker's order, then enables the selector, sets a white background and
    ''' resumes its layout. Unlike RunWorkerCompleted it does not clear the selector first, so the
    ''' bands are added after any nodes already there.
    ''' </summary>
    Private Sub CompleteProducts()
        Try


            Dim nProdline As TreeNode = GetNodeByProductLine(theDrawing)
            Dim nRange As TreeNode = GetNodeByRange(theDrawing)
            Dim nStencil As TreeNode = GetNodeByStencil(theDrawing)
            Dim nPrefix As TreeNode = GetNodeByPrefix(theDrawing)
            With tvwSelector
                .Nodes.Add(nProdline)
                .Nodes.Add(nRange)
                .Nodes.Add(nStencil)
                .Nodes.Add(nPrefix)
                .Enabled = True
                .BackColor = System.Drawing.Color.White
                .ResumeLayout(True)
            End With
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads indices 1, 2, 7 and 8 of the argument array that DoWork handed back; when the copy
    ''' flag at 7 is True, the refilled list is copied to the clipboard. A cancelled run exits
    ''' first, so no copy is made.
    ''' </summary>
    Private Sub BOMWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BOMWorker.RunWorkerCompleted
        Try
            If e.Cancelled Then
                Exit Sub
            Else
                If Not e.Result Is Nothing Then
                    Dim results() As Object = CType(e.Result, Object())
                    Dim worker_Drawing As nicDrawing = CType(results(1), nicDrawing)
                    Dim worker_Explorer As TreeView = CType(results(2), TreeView)
                    Dim CopytoClipBoard As Boolean = CType(results(7), Boolean)
                    Dim worker_List As ListView = CType(results(8), ListView)
                    If CopytoClipBoard = True Then CopyTheListToClipboard(worker_List)

                End If

            End If
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    Private Sub btnSearch_Click(sender As System.Object, e As System.EventArgs) Handles btnSearch.Click
        ' SelectedIndex is -1 when no entry is chosen, and that value is passed to FilterSearch
        ' unchanged along with the match text.
        FilterSearch(cbbWhat.SelectedIndex, txbMatch.Text)
    End Sub

#End Region
End Class
