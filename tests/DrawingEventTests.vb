Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>What the drawing and the application sink do with the document's and Visio's events.</summary>
Public Class DrawingEventTests

    ''' <summary>
    ''' The cord's master gains a row labelled "U Position" that the instance sees. The U that
    ''' gluing writes comes from the cabinet point glued to: X4 and the point Glued picks with 10
    ''' both give "04".
    ''' </summary>
    <Fact>
    Public Sub VneMasterGetsAUPositionCellAndGlueFillsIt()
        Using b As New Bench()
            Dim cord = b.Drop("Patch Cord")
            Dim master = b.Doc.Masters("Patch Cord").Shapes(1)
            Assert.Equal("U Position", master.Cells("Prop.UPosition.Label").ResultStr(""))
            ' With 0 as its second argument, CellExistsU also counts a cell the shape inherits
            ' from its master, so this holds whether the row sits on the instance or only on the
            ' master.
            Assert.NotEqual(0S, cord.CellExistsU("Prop.UPosition", 0))

            ' Slot rows name their U: "SlotLeft4A" and "SlotRight4A" are both U 04.
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            ' Only the cord's begin point is glued; the U written to the cord is read from the
            ' cabinet cell it lands on.
            cord.Cells("BeginX").GlueTo(cabinet.Cells("Connections.X4"))
            Assert.Equal("04", cord.Cells("Prop.UPosition").ResultStr(""))
            Dim enclosure = b.Glued("Fibre Enclosure", cabinet, 10)
            Assert.Equal("04", enclosure.Cells("Prop.UPosition").ResultStr(""))
            ' The node text puts the U and " : " ahead of the part number.
            Assert.StartsWith("04 : FO-1U-12", b.Node(enclosure).Text)
        End Using
    End Sub

    ''' <summary>
    ''' The shape changer that job's master-added step uses: rows are read whole, text formulas
    ''' included; the off-page actions go to their own named rows, on a master that has them too;
    ''' a shape moved onto one layer leaves all the others.
    ''' </summary>
    <Fact>
    Public Sub ShapeChangerReadsWholeRowsNamesTheOffPageActionsAndMovesAShapeOntoOneLayer()
        Using b As New Bench()
            ' The changer is handed the bench's Visio application before any of its calls.
            Dim changer As New ShapeChanger() With {.Application = b.Host.App}
            Dim panel = b.Drop("Patch Panel")
            ' GetPropCell returns the whole property row as 10 entries; entry 0 is the value
            ' formula and entry 2 the label formula.
            Dim prop = changer.GetPropCell(panel, "PartNumber")
            Assert.Equal(10, prop.Length)
            Assert.Equal({panel.CellsU("Prop.PartNumber").FormulaU, panel.CellsU("Prop.PartNumber.Label").FormulaU}, {prop(0), prop(2)})
            changer.AddUserCell(panel, "Note", """Say""", """Hello""")
            ' Formulas read back may carry a leading "=", so each is trimmed of it before it is
            ' compared with the text formula written.
            Assert.Equal({"""Say""", """Hello"""}, changer.GetUserCell(panel, "Note").Cast(Of String)().Select(Function(f) f.TrimStart("="c)))
            changer.AddSmartTagCell(panel, "Tag1", "1", "2", """T""", "0", "0", "0", "1", """Tip""", "FALSE")
            ' The tag row is written from ten values but read back, with 0 and its name, as nine
            ' entries; entry 7 holds the tip's formula.
            Dim tag = changer.GetSmartTagCell(panel, 0, "Tag1")
            Assert.Equal(9, tag.Length)
            Assert.EndsWith("""Tip""", CStr(tag(7)))

            Dim cabinet = b.Drop("Cabinet", 3, 4)
            b.Select(cabinet)
            ' False writes the actions on the instance. The first True writes them on the
            ' cabinet's master, and the second repeats that on a master that already has them,
            ' which must leave the same three formulas.
            For Each useMaster In {False, True, True}
                changer.AddOPC(cabinet, useMaster, False)
                Dim shape = If(useMaster, b.Doc.Masters("Cabinet").Shapes(1), cabinet)
                Assert.Equal("RUNADDONWARGS(""OPC"",""/CMD=1"")", shape.CellsU("Actions.CreateOPC.Action").FormulaU.TrimStart("="c))
                Assert.Equal("""Reset off-page reference""", shape.CellsU("Actions.ResetOPC.Menu").FormulaU.TrimStart("="c))
                Assert.Equal("(STRSAME(User.OPCShapeID,""""))", shape.CellsU("Actions.ResetOPC.Disabled").FormulaU.TrimStart("="c))
                ' After the first master pass, the master gets a hyperlink row named
                ' OffPageConnector if it lacks one, so the repeat pass runs on a master that has
                ' that row too.
                If useMaster AndAlso shape.CellExistsU("Hyperlinks.OffPageConnector", 0) = 0 Then shape.Hyperlinks.Add().Name = "OffPageConnector"
            Next

            For Each name In {"A", "B", "C"}
                ' Without the exclusive flag, each call adds a layer, so the panel ends this loop
                ' on A, B and C.
                changer.AddShapeToLayer(panel, name, False, "")
            Next
            changer.AddShapeToLayer(panel, "D", True, "")
            Assert.Equal("D", panel.Layer(1).Name)
            ' A layer count of 1 proves that the panel left A, B and C, not just that D was added.
            Assert.Equal(1, panel.LayerCount)
        End Using
    End Sub

    <Fact>
    Public Sub PagesGetTheBorderAndANodeThatFollowsRenameDeleteAndSaveAs()
        Using b As New Bench()
            ' The lambda rereads the page nodes on each call, so each assert sees the tree as the
            ' last page event left it.
            Dim pageNodes = Function() b.Bar.tvwExplorer.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToList()
            Assert.Equal("Nortavel Border", b.Page.Shapes(1).Master.Name)
            Assert.Equal({"Page-1", "Page-2"}, pageNodes())

            b.Page.Name = "Rack room"
            Assert.Equal({"Page-1", "Rack room"}, pageNodes())
            ' Delete's argument 0 asks Visio not to renumber the remaining pages.
            b.Page.Delete(0)
            Assert.Equal({"Page-1"}, pageNodes())

            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "MineRoSavedAs.vsd")
            b.Doc.SaveAs(file)
            ' Only the file name, not the temp path, becomes the root node's text.
            Assert.Equal("MineRoSavedAs.vsd", b.Bar.tvwExplorer.Nodes(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub DroppedProductTakesThePendingDragAndItsNodeFollowsPartNumberAndQuantity()
        Using b As New Bench()
            ' The docked stencil's window opening synced its products.
            Dim product = Globals.ThisAddIn.Products.Products.Single(Function(p) p.PartNumber = "CP-48-6A")
            ' A pending product is taken by the next drop: its part number lands on the shape and
            ' the pending value is cleared, so a later drop does not take it again.
            b.Drawing.DragProduct = product
            Dim panel = b.Drop("Patch Panel")
            Assert.Equal("CP-48-6A", panel.Cells("Prop.PartNumber").ResultStr(""))
            Assert.Null(b.Drawing.DragProduct)
            Assert.Single(b.Drawing.Items, Function(i) i.Shape Is panel)
            Dim node = b.Node(panel)
            Assert.Equal("CP-48-6A : 48 port Cat6A patch panel", node.Text)
            ' The node sits under the node of the page dropped on.
            Assert.Equal("Page-2", node.Parent.Text)

            panel.Cells("Prop.PartNumber").FormulaU = """CP-24-6A"""
            ' After this edit, the node text follows the new part number and ends with the shape's
            ' ID in brackets, which the text at the drop did not carry.
            Assert.Equal("CP-24-6A : 24 port Cat6A patch panel [" & panel.ID & "]", node.Text)
            ' A quantity of 0 takes the item off the panel once nothing is pending.
            panel.Cells("Prop.Quantity").FormulaU = "0"
            Assert.Null(b.Node(panel))
        End Using
    End Sub

    <Fact>
    Public Sub GlueMovesTheNodeUnderItsParentAndUnglueBackUnderThePage()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim panel = b.Glued("Patch Panel", cabinet, 3)
            Assert.Same(b.Node(cabinet), b.Node(panel).Parent)
            ' Gluing with 3 gives a Location formula reading the cabinet's text through its
            ' NameID, Position "3", and a node text opening with "03".
            Assert.Equal("=ShapeText(" & cabinet.NameID & "!theText,84)", panel.Cells("Prop.Location").FormulaU)
            Assert.Equal("3", panel.Cells("Prop.Position").ResultStr(""))
            Assert.StartsWith("03 : ", b.Node(panel).Text)

            ' Moving a glued shape breaks its glue.
            panel.Cells("PinX").ResultIU = 9
            ' Setting PinX to 9 inches moves the panel off the slot. With no connects left, its
            ' node returns under the page without the position prefix.
            Assert.Equal(0, panel.Connects.Count)
            Assert.Equal("Page-2", b.Node(panel).Parent.Text)
            Assert.StartsWith("CP-24-6A", b.Node(panel).Text)
        End Using
    End Sub

    <Fact>
    Public Sub DisplayFlagsOfOneSelectedShapeAreCopiedToTheOthers()
        Using b As New Bench()
            Dim panel = b.Drop("Patch Panel"), enclosure = b.Drop("Fibre Enclosure"), other = b.Drop("Patch Panel")
            b.Select(panel, enclosure)
            ' Each flag on the panel becomes NOT of the unselected panel's formula, so it differs
            ' from that shape's value whatever it held. The selected enclosure must copy it, and
            ' the unselected panel must keep its old formula.
            For Each flag In {"User.HideText", "User.HideAssetData", "User.DisplayAssetNumber", "User.DisplayPartNumber"}
                Dim before = other.Cells(flag).FormulaU
                panel.Cells(flag).FormulaU = "NOT(" & before & ")"
                Assert.Equal(panel.Cells(flag).FormulaU, enclosure.Cells(flag).FormulaU)
                Assert.Equal(before, other.Cells(flag).FormulaU)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DeletingASelectionTakesItsNodesOff()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim panel = b.Glued("Patch Panel", cabinet, 1)
            Dim kept = b.Drop("Fibre Enclosure")
            b.Select(cabinet, panel)
            ' The selection holds a cabinet and the panel glued into it; both nodes must go while
            ' the unselected shape keeps its own.
            b.Window.Selection.Delete()
            Assert.Null(b.Node(cabinet))
            Assert.Null(b.Node(panel))
            Assert.NotNull(b.Node(kept))
        End Using
    End Sub

    <Fact>
    Public Sub SelectionChangeListsTheSelectedItemsAndSelectsTheNode()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim panel = b.Glued("Patch Panel", cabinet, 2)
            b.Select(panel, cabinet)
            ' Each row is read as its text plus subitems 1 and 4, which for these shapes hold the
            ' part number and a 1.
            Dim rows = b.Bar.ListViewSelection.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & " | " & i.SubItems(1).Text & " | " & i.SubItems(4).Text)
            Assert.Equal({"02 : CP-24-6A : 24 port Cat6A patch panel | CP-24-6A | 1", "NR-42-68 : 42U Cabinet 600x800 | NR-42-68 | 1"}, rows)
            ' The tree selects the panel's node, the first shape passed to Select.
            Assert.Same(b.Node(panel), b.Bar.tvwExplorer.SelectedNode)

            b.Window.DeselectAll()
            Assert.Empty(b.Bar.ListViewSelection.Items)
            ' With nothing selected, the list empties and the tree falls back to the page's node.
            Assert.Equal("Page-2", b.Bar.tvwExplorer.SelectedNode.Text)
        End Using
    End Sub

End Class
