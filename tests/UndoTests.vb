Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>The explorer tree follows Visio's Undo and Redo through the panel's undo units.</summary>
Public Class UndoTests

    ''' <summary>The tree node keyed by a page's or shape's unique ID, or Nothing.</summary>
    Private Shared Function Node(ByVal tree As TreeView, ByVal key As String) As TreeNode
        ' Find searches every level by node name, so a node is found however deep it is nested;
        ' FirstOrDefault gives Nothing once it has been removed.
        Return tree.Nodes.Find(key, True).FirstOrDefault()
    End Function

    ''' <summary>A Nortavel drawing with its explorer open and a page added to it; the Nortavel stencil opened.</summary>
    Private Shared Function Setup(ByVal host As TestHost, ByRef tree As TreeView, ByRef stencil As Visio.Document) As Visio.Page
        Dim doc = StartTests.NewDrawing(host, True)
        stencil = host.OpenStencil()
        ' The explorer exists here because NewDrawing answered Yes to the explorer question.
        tree = host.AddIn.AppEventSink.GetDrawing(doc).AnchorBar().tvwExplorer
        ' Adding the page inside Quietly fails the test if the add-in shows any error box; the
        ' drawing then has two pages.
        Return TestHost.Quietly(Function() doc.Pages.Add())
    End Function

    <Fact>
    Public Sub PageAddedOrDeletedAndShapeAddedComeAndGoWithUndoAndRedo()
        Using host As New TestHost()
            Dim tree As TreeView = Nothing, stencil As Visio.Document = Nothing
            Dim page = Setup(host, tree, stencil)
            Dim doc = page.Document
            ' The tree keys each node by this unique ID, so lookups do not depend on page names or
            ' numbers.
            Dim pageKey = page.PageSheet.UniqueID(1)
            Dim pageNode = Node(tree, pageKey)
            Dim cabinet = TestHost.Quietly(Function() page.Drop(stencil.Masters("Cabinet"), 3, 4))
            Dim cabinetNode = Node(tree, cabinet.UniqueID(1))
            Assert.Same(pageNode, cabinetNode.Parent)

            ' The first Undo removes the dropped cabinet and the second removes the added page;
            ' the two Redo calls restore them in that order.
            TestHost.Quietly(Sub()
                                 host.App.Undo()
                                 ' A removed TreeNode belongs to no TreeView.
                                 Assert.Null(cabinetNode.TreeView)
                                 Assert.Equal(0, page.Shapes.Cast(Of Visio.Shape)().Count(Function(s) s Is cabinet))
                                 host.App.Undo()
                                 Assert.Null(Node(tree, pageKey))
                                 Assert.Equal(1, doc.Pages.Count)
                                 host.App.Redo()
                                 host.App.Redo()
                             End Sub)
            ' Same checks that Redo brings back the original node objects rather than rebuilt
            ' ones.
            Assert.Same(pageNode, Node(tree, pageKey))
            Assert.Same(cabinetNode, Node(tree, cabinet.UniqueID(1)))
            Assert.Same(pageNode, cabinetNode.Parent)

            ' Recorded so that undoing the delete can be checked to restore the node at its old
            ' position.
            Dim index = pageNode.Index
            TestHost.Quietly(Sub() page.Delete(0))
            Assert.Null(Node(tree, pageKey))
            TestHost.Quietly(Sub() host.App.Undo())
            Assert.Equal(2, doc.Pages.Count)
            Assert.Same(pageNode, Node(tree, pageKey))
            Assert.Equal(index, pageNode.Index)
            Assert.Same(pageNode, cabinetNode.Parent)
            TestHost.Quietly(Sub() host.App.Redo())
            Assert.Null(Node(tree, pageKey))
            Assert.Equal(1, doc.Pages.Count)
            ' Pumping inside Quietly lets the panel's workers finish and fails if any of them
            ' shows a message.
            TestHost.Quietly(Sub() TestHost.Pump())
        End Using
    End Sub

    ''' <summary>
    ''' A connection moves the item's node under its parent's and back. The rename is played through
    ''' the panel's own handler: on the part-number path the drawing purges Visio's undo once the
    ''' panel is refreshed (HandleNonePending), so nothing is left there to undo.
    ''' </summary>
    <Fact>
    Public Sub ItemConnectedOrRenamedGoesBackAndForthWithUndoAndRedo()
        Using host As New TestHost()
            Dim tree As TreeView = Nothing, stencil As Visio.Document = Nothing
            Dim page = Setup(host, tree, stencil)
            Dim cabinet = TestHost.Quietly(Function() page.Drop(stencil.Masters("Cabinet"), 3, 4))
            Dim panel = TestHost.Quietly(Function() page.Drop(stencil.Masters("Patch Panel"), 6, 4))
            Dim pageNode = Node(tree, page.PageSheet.UniqueID(1))
            Dim cabinetNode = Node(tree, cabinet.UniqueID(1)), panelNode = Node(tree, panel.UniqueID(1))
            ' Gluing moves the panel, so PinX is kept to check that Undo restores its position as
            ' well as its node's place.
            Dim index = panelNode.Index, pinX = panel.Cells("PinX").ResultIU

            ' Gluing the panel to the cabinet's slot must move its node under the cabinet's node.
            TestHost.Quietly(Sub() panel.CellsU("Connections.X1").GlueTo(cabinet.CellsU("Connections.SlotLeft1A.X")))
            Assert.Same(cabinetNode, panelNode.Parent)
            TestHost.Quietly(Sub() host.App.Undo())
            Assert.Equal(0, panel.Connects.Count)
            Assert.Equal(pinX, panel.Cells("PinX").ResultIU)
            Assert.Same(pageNode, panelNode.Parent)
            Assert.Equal(index, panelNode.Index)
            TestHost.Quietly(Sub() host.App.Redo())
            Assert.Equal(1, panel.Connects.Count)
            Assert.Same(cabinetNode, panelNode.Parent)

            Dim oldText = panelNode.Text
            ' With events off, the panel does not see this formula change; the rename is then
            ' driven by calling its handler directly.
            host.App.EventsEnabled = 0
            panel.Cells("Prop.PartNumber").FormulaU = "INDEX(1,Prop.PartNumber.Format)"
            host.App.EventsEnabled = -1
            Dim bar = host.AddIn.AppEventSink.GetDrawing(page.Document).AnchorBar()
            TestHost.Quietly(Sub() bar.HandleItemNameChanged(panel))
            Dim newText = panelNode.Text
            ' The node text must take the part number the formula now picks; Undo and Redo then
            ' switch between the old and new texts.
            Assert.Contains("CP-48-6A", newText)
            TestHost.Quietly(Sub() host.App.Undo())
            Assert.Equal(oldText, panelNode.Text)
            TestHost.Quietly(Sub() host.App.Redo())
            Assert.Equal(newText, panelNode.Text)
            TestHost.Quietly(Sub() TestHost.Pump())
        End Using
    End Sub

End Class
