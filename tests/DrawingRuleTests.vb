Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>What the add-in reads from the shapes of a Nortavel drawing: items, positions, product filters.</summary>
Public Class DrawingRuleTests

    ''' <summary>
    ''' Section index of the connection points, used to add named rows and to read their cells by
    ''' section, row and column.
    ''' </summary>
    Private Const ConnectionPts As Short = Visio.VisSectionIndices.visSectionConnectionPts

    ''' <summary>A drawing from the Nortavel template, as the add-in tracks it (its Explorer window declined).</summary>
    Private Shared Function NewDrawing(ByVal host As TestHost) As nicDrawing
        Dim doc As Visio.Document
        ' The answerer is in scope only while the template opens, so the dialog that raises gets
        ' No and later dialogs are not answered by it.
        Using New DialogAnswerer(DialogResult.No)
            doc = host.App.Documents.Add(TestHost.DataFile("Nortavel.vst"))
        End Using
        ' GetDrawing gives the drawing the application sink keeps for this document, which is what
        ' each test queries.
        Return host.AddIn.AppEventSink.GetDrawing(doc)
    End Function

    <Fact>
    Public Sub ItemDescribesTheProductOfItsShape()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            Dim drawing = NewDrawing(host)
            Dim page = drawing.Document.Pages(1)
            Dim fibre = page.Drop(stencil.Masters("Fibre Enclosure"), 2, 2)
            ' Visio's INDEX is zero-based, so 1 picks the second entry of each Format list, giving
            ' part number FO-2U-24 with its matching description.
            fibre.Cells("Prop.PartNumber").FormulaU = "INDEX(1,Prop.PartNumber.Format)"
            fibre.Cells("Prop.ProductDescription").FormulaU = "INDEX(1,Prop.ProductDescription.Format)"
            Dim item = TestHost.Quietly(Function() New nicItem(drawing, fibre))
            Assert.Equal("FO-2U-24 : 2U fibre enclosure 24 port", item.FullDescription)
            Assert.Equal("OptiLink", item.NICProduct.Range)
            Assert.Equal("Fibre", item.NICProduct.ProductLine)
            Assert.Equal(1, item.Quantity)
            Dim range = fibre.Cells("Prop.Range")
            ' With the Prop.Range row deleted, a new item reports its range as "n/a".
            fibre.DeleteRow(range.Section, range.Row)
            Assert.Equal("n/a", TestHost.Quietly(Function() New nicItem(drawing, fibre)).NICProduct.Range)
            ' A shape that is not a product is described by its name.
            Dim border = page.Drop(stencil.Masters("Nortavel Border"), 5, 4)
            Assert.Equal(border.Name, TestHost.Quietly(Function() New nicItem(drawing, border)).FullDescription)
        End Using
    End Sub

    <Fact>
    Public Sub ItemTakesItsPositionFromTheSlotItIsGluedTo()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            Dim drawing = NewDrawing(host)
            Dim page = drawing.Document.Pages(1)
            Dim cabinet = page.Drop(stencil.Masters("Cabinet"), 3, 4)
            Dim panel = page.Drop(stencil.Masters("Patch Panel"), 8, 1)
            Dim fibre = page.Drop(stencil.Masters("Fibre Enclosure"), 8, 2)
            panel.Cells("Connections.X1").GlueTo(cabinet.Cells("Connections.SlotLeft3A.X"))
            fibre.Cells("Connections.X1").GlueTo(cabinet.Cells("Connections.SlotRight2A.X"))
            ' The example's empty Prop.Position is no number, which nicItem reports as an error.
            panel.Cells("Prop.Position").FormulaU = "0"
            ' Prop.Position numbers the connection row; Prop.UPosition names the slot.
            Dim panelItem = TestHost.Quietly(Function() New nicItem(drawing, panel))
            ' SlotLeft3A is connection row 3, so the panel's Position is 3 and its description
            ' opens "03". The fibre in SlotRight2A reads U "02" and opens with that.
            Assert.Equal(3, panelItem.Position)
            Assert.Equal("03 : CP-24-6A : 24 port Cat6A patch panel", panelItem.FullDescription)
            ' Making the item writes the found position back into the cell, replacing the 0 set
            ' above.
            Assert.Equal("3", panel.Cells("Prop.Position").ResultStr(""))
            Dim fibreItem = TestHost.Quietly(Function() New nicItem(drawing, fibre))
            Assert.Equal("02 : FO-1U-12 : 1U fibre enclosure 12 port", fibreItem.FullDescription)
            Assert.Equal("02", fibre.Cells("Prop.UPosition").ResultStr(""))
            Assert.Same(cabinet, panelItem.ParentShape)
        End Using
    End Sub

    <Fact>
    Public Sub UPositionComesFromTheSlotRowName()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            Dim drawing = NewDrawing(host)
            Dim cabinet = drawing.Document.Pages(1).Drop(stencil.Masters("Cabinet"), 3, 4)
            ' AddNamedRow returns the new row's index, used below to reach its first cell through
            ' CellsSRC.
            Dim row = cabinet.AddNamedRow(ConnectionPts, "SlotRight7B", 0)
            Assert.Equal("03", drawing.GetUPosition(cabinet.Cells("Connections.SlotLeft3A.X")))
            ' SlotLeft3A reads "03" while the added SlotRight7B reads "7B". A non-slot row such as
            ' Rail4A, or a cell outside the connection section, yields no U.
            Assert.Equal("7B", drawing.GetUPosition(cabinet.CellsSRC(ConnectionPts, row, 0)))
            Dim other = cabinet.AddNamedRow(ConnectionPts, "Rail4A", 0)
            Assert.Equal("", drawing.GetUPosition(cabinet.CellsSRC(ConnectionPts, other, 0)))
            Assert.Equal("", drawing.GetUPosition(cabinet.Cells("Prop.Range")))
        End Using
    End Sub

    <Fact>
    Public Sub PositionIsTheConnectionRowNumber()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            Dim drawing = NewDrawing(host)
            Dim cabinet = drawing.Document.Pages(1).Drop(stencil.Masters("Cabinet"), 3, 4)
            ' SlotRight2A's X cell lies in connection row 8, so its position is 8; a cell outside
            ' the section gives 0.
            Assert.Equal(8, drawing.GetPosition(cabinet.Cells("Connections.SlotRight2A.X")))
            Assert.Equal(0, drawing.GetPosition(cabinet.Cells("Prop.Range")))
        End Using
    End Sub

    <Fact>
    Public Sub FilteredProductsMatchMasterAndPartNumberOnce()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            TestHost.Quietly(Sub() host.AddIn.Products.AddProduct(stencil))
            Dim drawing = NewDrawing(host)
            ' m: matches by master name and p: by part number regardless of case, so pc-6a-2 finds
            ' PC-6A-2. CP-24-6A, found both ways, is returned once. Neither the x: entry's
            ' NR-42-68 nor the unprefixed FO-1U-12 is returned.
            Dim found = TestHost.Quietly(Function() drawing.GetFilteredProducts("m:patch panel;p:pc-6a-2;p:CP-24-6A;x:NR-42-68;FO-1U-12"))
            ' The three results come back ordered by part number.
            Assert.Equal({"CP-24-6A", "CP-48-6A", "PC-6A-2"}, found.Select(Function(p) p.PartNumber).ToArray())
        End Using
    End Sub

End Class
