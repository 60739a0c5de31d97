Imports System.Reflection
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' The drawing explorer tab and the Options tab's selection list, on a drawing whose page 1
''' holds a cabinet with two patch panels glued into it and a patch cord glued to the first panel,
''' and whose page 2 holds a second cabinet; the explorer is refreshed before each test.
''' </summary>
Public Class ExplorerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own host, window and drawing from
    ''' the constructor and frees them in Dispose.
    ''' </summary>
    Private ReadOnly host As New TestHost()
    Private ReadOnly visioWindow As New Visio.HostWindow(host.App)
    Private ReadOnly doc As Visio.Document
    Private ReadOnly bar As nicAnchorBar
    ''' <summary>
    ''' These are set inside the constructor's Quietly block and shared by every test method of the
    ''' instance.
    ''' </summary>
    Private cab, pp1, pp2, cord, cab2 As Visio.Shape

    Public Sub New()
        visioWindow.Show()
        doc = StartTests.NewDrawing(host, True)
        bar = host.AddIn.AppEventSink.GetDrawing(doc).AnchorBar()
        ' The explorer tab is made current, and Settle then waits out any worker run before shapes
        ' are dropped.
        bar.tbcMain.SelectedTab = bar.tpgExplorer
        Settle()
        TestHost.Quietly(Sub()
                             Dim stencil = host.OpenStencil()
                             Dim page = doc.Pages(1)
                             cab = page.Drop(stencil.Masters("Cabinet"), 3, 4)
                             pp1 = page.Drop(stencil.Masters("Patch Panel"), 6, 1)
                             ' The panels go into left slots 1A and then 2A of the cabinet, which
                             ' gives the child order pp1, pp2 that the tree test checks.
                             pp1.Cells("Connections.X1").GlueTo(cab.Cells("Connections.SlotLeft1A.X"))
                             pp2 = page.Drop(stencil.Masters("Patch Panel"), 6, 1)
                             pp2.Cells("Connections.X1").GlueTo(cab.Cells("Connections.SlotLeft2A.X"))
                             cord = page.Drop(stencil.Masters("Patch Cord"), 8, 1)
                             ' The cord's begin point is glued to pp1, so its node sits under pp1
                             ' rather than under the cabinet or page.
                             cord.Cells("BeginX").GlueTo(pp1.Cells("Connections.X1"))
                             cab2 = doc.Pages.Add().Drop(stencil.Masters("Cabinet"), 3, 4)
                             ' With page 1 back in the window, the refresh runs and Settle waits
                             ' for its worker. The root node is then selected, so each test starts
                             ' with a bill over the whole document.
                             host.App.ActiveWindow.Page = page
                             bar.RefreshToolStripMenuItem2.PerformClick()
                             Settle()
                             bar.tvwExplorer.SelectedNode = bar.tvwExplorer.Nodes(0)
                         End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The host is disposed before the Visio host window that was built on its application.
        host.Dispose()
        visioWindow.Dispose()
    End Sub

    ''' <summary>Lets the message loop run until the panel's explorer worker is done.</summary>
    Private Sub Settle()
        ' The bar's worker is private, so it is reached by reflection; the field is looked up
        ' once, but its value is reread on each pass.
        Dim field = GetType(nicAnchorBar).GetField("_BOMWorker", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' The wait is capped at 20 seconds, after which the test goes on with whatever the tree
        ' holds by then.
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do
            ' Pumping messages between 5 ms sleeps lets anything the worker posts to this thread
            ' run, its completion included.
            Application.DoEvents()
            Dim worker = CType(field.GetValue(bar), ComponentModel.BackgroundWorker)
            ' No worker at all means no run was started, so there is nothing to wait for.
            If worker Is Nothing OrElse Not worker.IsBusy Then Exit Do
            Threading.Thread.Sleep(5)
        Loop Until DateTime.Now > deadline
        ' A final pump runs messages posted while the worker finished.
        Application.DoEvents()
    End Sub

    Private Function NodeOf(ByVal shape As Visio.Shape) As TreeNode
        ' Nodes are keyed by the shape's UniqueID and searched at every depth; Single fails the
        ' test if the shape has no node or several.
        Return bar.tvwExplorer.Nodes.Find(shape.UniqueID(0), True).Single()
    End Function

    Private Shared Function Keys(ByVal node As TreeNode) As String()
        Return node.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Name).ToArray()
    End Function

    ''' <summary>The bill's rows as "qty part number".</summary>
    Private Function Bill() As String()
        Return bar.ListViewBOM.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & " " & i.SubItems(1).Text).ToArray()
    End Function

    Private Function Cell(ByVal shape As Visio.Shape, ByVal name As String) As String
        Return shape.Cells(name).ResultStr("")
    End Function

    <Fact>
    Public Sub TreeListsEachPageWithConnectedItemsUnderTheirParents()
        Dim root = bar.tvwExplorer.Nodes(0)
        Assert.Equal({"Page-1", "Page-2"}, root.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
        Dim page1 = root.Nodes(0)
        Assert.Same(doc.Pages(1), page1.Tag)
        ' A page node is keyed by its PageSheet's UniqueID and carries the page itself in Tag.
        Assert.Equal(doc.Pages(1).PageSheet.UniqueID(0), page1.Name)
        Assert.Equal(1, page1.ImageIndex)
        Assert.Equal({cab.UniqueID(0)}, Keys(page1))
        Assert.Equal({pp1.UniqueID(0), pp2.UniqueID(0)}, Keys(NodeOf(cab)))
        Assert.Equal({cord.UniqueID(0)}, Keys(NodeOf(pp1)))
        Assert.Equal({cab2.UniqueID(0)}, Keys(root.Nodes(1)))

        ' A partial run keeps the nodes there and adds only the missing ones, under their parent.
        NodeOf(pp2).Remove()
        TestHost.Quietly(Sub()
                             bar.SyncTreeWithDrawing(False, False)
                             Settle()
                         End Sub)
        Assert.Equal({pp1.UniqueID(0), pp2.UniqueID(0)}, Keys(NodeOf(cab)))
        ' Each page node counts itself plus its descendants. Page 1 has cab, pp1, pp2 and cord (4
        ' + 1 = 5), and page 2 has cab2 (1 + 1 = 2), so the total of 7 shows no node was added
        ' twice.
        Assert.Equal(7, root.Nodes.Cast(Of TreeNode)().Sum(Function(n) n.GetNodeCount(True) + 1))
    End Sub

    <Fact>
    Public Sub TheBillSumsThePartsUnderTheSelectedNodeAndAColumnClickSortsIt()
        Assert.Equal({"Qty", "Part Number", "Product Description", "Product Line", "Range", "Group", "Manufacturer"},
                     bar.ListViewBOM.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text).ToArray())
        ' With the root selected, the bill spans both pages: pp1 and pp2 give 2 CP-24-6A, cab and
        ' cab2 give 2 NR-42-68, and the cord gives 1 PC-6A-1.
        Assert.Equal({"2 CP-24-6A", "2 NR-42-68", "1 PC-6A-1"}, Bill())
        Dim row = bar.ListViewBOM.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)
        Assert.Equal({"2", "CP-24-6A", "24 port Cat6A patch panel", "Copper", "Cat6A", "24 port Cat6A patch panel", "Nortavel"}, row.ToArray())

        ' A click on a column sorts the rows by its text, each click in the other order.
        Dim columnClick = GetType(ListView).GetMethod("OnColumnClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' OnColumnClick is protected, so it is invoked by reflection to raise ColumnClick as a
        ' header click would. The first click on column 1 reverses the starting order.
        columnClick.Invoke(bar.ListViewBOM, {New ColumnClickEventArgs(1)})
        Assert.Equal({"1 PC-6A-1", "2 NR-42-68", "2 CP-24-6A"}, Bill())
        columnClick.Invoke(bar.ListViewBOM, {New ColumnClickEventArgs(1)})
        Assert.Equal({"2 CP-24-6A", "2 NR-42-68", "1 PC-6A-1"}, Bill())

        ' Page 2's node narrows the bill to cab2; pp1's node narrows it to pp1 and the cord glued
        ' to it.
        bar.tvwExplorer.SelectedNode = bar.tvwExplorer.Nodes(0).Nodes(1)
        Assert.Equal({"1 NR-42-68"}, Bill())
        bar.tvwExplorer.SelectedNode = NodeOf(pp1)
        Assert.Equal({"1 CP-24-6A", "1 PC-6A-1"}, Bill())
    End Sub

    <Fact>
    Public Sub CopyPutsTheBillOnTheClipboardAndExportHandsItToExcel()
        Dim rows = {"Qty | Part Number | Product Description | Product Line | Range | Group | Manufacturer",
                    "2 | CP-24-6A | 24 port Cat6A patch panel | Copper | Cat6A | 24 port Cat6A patch panel | Nortavel",
                    "2 | NR-42-68 | 42U Cabinet 600x800 | Cabinets | NetRack | 42U Cabinet 600x800 | Nortavel",
                    "1 | PC-6A-1 | Cat6A patch cord 1m | Copper | Cat6A | Cat6A patch cord 1m | Nortavel"}
        For Each copy In {bar.CopyToClipboardToolStripMenuItem, bar.CopyToClipboardToolStripMenuItem1, bar.ToClipboardToolStripMenuItem}
            ' Seeding the clipboard with "-" makes sure the text checked was written by this
            ' click.
            Clipboard.SetText("-")
            copy.PerformClick()
            ' All three copy items give the same text: header first, columns separated by tabs,
            ' rows joined by CRLF.
            Assert.Equal(String.Join(vbCrLf, rows).Replace(" | ", vbTab), Clipboard.GetText())
        Next

        Dim console0 = Console.Out
        For Each export In {bar.ExportToExcelToolStripMenuItem, bar.ExportToExcelToolStripMenuItem1, bar.ToExcelToolStripMenuItem}
            Dim excel As New IO.StringWriter()
            ' Console.Out is put back in Finally so that a failing click does not leave it
            ' redirected for later tests.
            Console.SetOut(excel)
            Try
                TestHost.Quietly(Sub() export.PerformClick())
            Finally
                Console.SetOut(console0)
            End Try
            ' The range A1:G4 spans seven columns and four rows, the header plus three parts; each
            ' pasted row is logged indented by two spaces.
            Dim expected = {"Excel: pasted into Sheet1!$A$1:$G$4:"}.Concat(rows.Select(Function(r) "  " & r)).Concat(
                           {"Excel: Table1 made over Sheet1!$A$1:$G$4 with its header row", "Excel: Table1 renamed Table1", "Excel: Table1 styled TableStyleMedium2"})
            ' Splitting on both CRLF and LF accepts either line ending in the captured output.
            Assert.Equal(expected, excel.ToString().TrimEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None))
        Next
    End Sub

    <Fact>
    Public Sub ShowSelectsAndZoomsToTheItemOrShowsThePage()
        Dim window = host.App.ActiveWindow
        bar.tvwExplorer.SelectedNode = NodeOf(pp2)
        TestHost.Quietly(Sub() bar.ShowToolStripMenuItem.PerformClick())
        Assert.Same(pp2, window.Selection.Cast(Of Visio.Shape)().Single())
        ' Show on an item selects only that shape, zooms to 1.5 and centres the view on the
        ' shape's pin.
        Assert.Equal(1.5, window.Zoom)
        Dim x, y As Double
        window.GetViewCenter(x, y)
        Assert.Equal({pp2.Cells("PinX").ResultIU, pp2.Cells("PinY").ResultIU}, {x, y})

        bar.tvwExplorer.SelectedNode = bar.tvwExplorer.Nodes(0).Nodes(1)
        ' Show on a page node moves the window to that page, clears the selection and leaves a
        ' zoom other than 1.5.
        TestHost.Quietly(Sub() bar.ShowToolStripMenuItem1.PerformClick())
        Assert.Same(doc.Pages(2), window.Page)
        Assert.Equal(0, window.Selection.Count)
        Assert.NotEqual(1.5, window.Zoom)
    End Sub

    <Fact>
    Public Sub DisplayCommandsWriteTheirCellOnTheItemsOfTheirScope()
        bar.tvwExplorer.SelectedNode = NodeOf(cab)
        TestHost.Quietly(Sub()
                             ' ThisItem writes the cabinet alone. AllItemsWithin writes pp1 and
                             ' pp2 but leaves the cord, one level deeper under pp1, at FALSE.
                             ' ThisAndAllItemsWithin writes the cabinet and both panels.
                             bar.TXHideOnThisItemToolStripMenuItem.PerformClick()
                             Assert.Equal({"TRUE", "FALSE", "FALSE"}, {Cell(cab, "User.HideText"), Cell(pp1, "User.HideText"), Cell(pp2, "User.HideText")})
                             bar.TXHideOnAllItemsWithinThisToolStripMenuItem.PerformClick()
                             Assert.Equal({"TRUE", "TRUE", "TRUE", "FALSE"}, {Cell(cab, "User.HideText"), Cell(pp1, "User.HideText"), Cell(pp2, "User.HideText"), Cell(cord, "User.HideText")})
                             bar.TXShowOnThisAndAllItemsWithinToolStripMenuItem.PerformClick()
                             Assert.Equal({"FALSE", "FALSE", "FALSE"}, {Cell(cab, "User.HideText"), Cell(pp1, "User.HideText"), Cell(pp2, "User.HideText")})

                             bar.ADHideForThisAndAllItemsWithinToolStripMenuItem.PerformClick()
                             bar.DANExcludeForAllItemsWithinToolStripMenuItem.PerformClick()
                             bar.DPAExcludeForThisItemOnlyToolStripMenuItem1.PerformClick()
                         End Sub)
        ' The asset number exclusion covered only the items within, so the cabinet keeps TRUE. The
        ' part number exclusion was for the cabinet alone, so pp2 keeps TRUE.
        Assert.Equal({"TRUE", "TRUE"}, {Cell(cab, "User.HideAssetData"), Cell(pp2, "User.HideAssetData")})
        Assert.Equal({"TRUE", "FALSE"}, {Cell(cab, "User.DisplayAssetNumber"), Cell(pp2, "User.DisplayAssetNumber")})
        Assert.Equal({"FALSE", "TRUE"}, {Cell(cab, "User.DisplayPartNumber"), Cell(pp2, "User.DisplayPartNumber")})

        ' On a page node the scope is the page's items, on the document node those of every page.
        TestHost.Quietly(Sub()
                             bar.tvwExplorer.SelectedNode = bar.tvwExplorer.Nodes(0).Nodes(0)
                             bar.TXHideOnThisAndAllItemsWithinToolStripMenuItem.PerformClick()
                             Assert.Equal({"TRUE", "TRUE", "TRUE", "FALSE", "FALSE"}, {Cell(cab, "User.HideText"), Cell(pp1, "User.HideText"), Cell(pp2, "User.HideText"), Cell(cord, "User.HideText"), Cell(cab2, "User.HideText")})
                             bar.tvwExplorer.SelectedNode = bar.tvwExplorer.Nodes(0)
                             bar.TXHideOnThisAndAllItemsWithinToolStripMenuItem.PerformClick()
                         End Sub)
        ' Only the root node's run reaches cab2 on the other page.
        Assert.Equal("TRUE", Cell(cab2, "User.HideText"))
    End Sub

    <Fact>
    Public Sub ClickingTheSelectionListSelectsTheItemInTheTree()
        ' Selecting pp2 in the Visio window fills the list with one row whose Tag is pp2's
        ' UniqueID.
        TestHost.Quietly(Sub() host.App.ActiveWindow.Select(pp2, Visio.VisSelectArgs.visDeselectAll Or Visio.VisSelectArgs.visSelect))
        Assert.Equal(pp2.UniqueID(0), bar.ListViewSelection.Items.Cast(Of ListViewItem)().Single().Tag)
        ' The root is selected first, so a tree landing on pp2's node can only come from the list
        ' click.
        bar.tvwExplorer.SelectedNode = bar.tvwExplorer.Nodes(0)
        ' The list is hidden (the designer's Visible False): its window is made so that it selects as a shown one does.
        bar.ListViewSelection.Handle.ToString()
        bar.ListViewSelection.Items(0).Selected = True
        Assert.Same(NodeOf(pp2), bar.tvwExplorer.SelectedNode)
    End Sub

    <Fact>
    Public Sub AClosingDrawingStopsTheRunAndOtherwiseTheCopyFlagCopiesTheBill()
        Dim drawing = host.AddIn.AppEventSink.GetDrawing(doc)
        Clipboard.SetText("-")
        ' With the drawing flagged as closing, the run leaves no page nodes and the clipboard
        ' still holds "-".
        drawing.IsClosing = True
        bar.SyncTreeWithDrawing(True, True)
        Settle()
        Assert.Empty(bar.tvwExplorer.Nodes(0).Nodes)
        Assert.Equal("-", Clipboard.GetText())

        drawing.IsClosing = False
        TestHost.Quietly(Sub()
                             ' The same call with the flag cleared rebuilds both page nodes and
                             ' copies the bill, header row first.
                             bar.SyncTreeWithDrawing(True, True)
                             Settle()
                         End Sub)
        Assert.Equal(2, bar.tvwExplorer.Nodes(0).Nodes.Count)
        Assert.StartsWith("Qty" & vbTab & "Part Number", Clipboard.GetText())
    End Sub

End Class
