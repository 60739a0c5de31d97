Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>The products the add-in reads from the Nortavel stencil's masters, and how it indexes them.</summary>
Public Class ProductTests

    ''' <summary>
    ''' Writes both list cells of the master's first shape; the lists are semicolon-separated, and
    ''' products pair entries at the same position in the two lists.
    ''' </summary>
    Private Shared Sub SetLists(ByVal master As Visio.Master, ByVal descriptions As String, ByVal partNumbers As String)
        ' Wrapping the list in doubled quotes makes the formula a string literal, so the cell's
        ' result is the list text itself.
        master.Shapes(1).Cells("Prop.ProductDescription.Format").FormulaU = """" & descriptions & """"
        master.Shapes(1).Cells("Prop.PartNumber.Format").FormulaU = """" & partNumbers & """"
    End Sub

    ''' <summary>
    ''' Keeps enumeration order, so each assertion that uses it checks order as well as content.
    ''' </summary>
    Private Shared Function PartNumbers(ByVal products As IEnumerable(Of nicProduct)) As String()
        Return products.Select(Function(p) p.PartNumber).ToArray()
    End Function

    <Fact>
    Public Sub MasterPairsDescriptionsWithPartNumbersByIndex()
        Using host As New TestHost()
            Dim master = host.OpenStencil().Masters("Patch Panel")
            ' Three descriptions meet two part numbers: the third description has no partner at
            ' its index, so only two products result.
            SetLists(master, "24 port;48 port;96 port", "CP-24;CP-48")
            ' Setting Master is the only step before the assertions, and it is what fills
            ' Products, Ranges and ProductLine.
            Dim m = TestHost.Quietly(Function() New nicMaster With {.Master = master})
            ' FullDescription is part number, " : ", then description; for example, "CP-24" and
            ' "24 port" give "CP-24 : 24 port".
            Assert.Equal({"CP-24 : 24 port", "CP-48 : 48 port"}, m.Products.Select(Function(p) p.FullDescription).ToArray())
            ' SetLists leaves the range and product line cells alone, so they keep the stencil's
            ' values.
            Assert.Equal({"Cat6A"}, m.Ranges.Keys.ToArray())
            Assert.Equal(m.Products, m.Ranges("Cat6A"))
            Assert.Equal("Copper", m.ProductLine)
            ' Each product refers back to the wrapper that built it, and the wrapper keeps the
            ' very Visio master it was given.
            Assert.All(m.Products, Sub(p) Assert.Same(m, p.Master))
            Assert.Same(master, m.Master)
        End Using
    End Sub

    <Fact>
    Public Sub MasterWithoutRangeHasNoProducts()
        Using host As New TestHost()
            Dim shape = host.OpenStencil().Masters("Cabinet").Shapes(1)
            Dim range = shape.Cells("Prop.Range")
            ' DeleteRow removes the whole Prop.Range row rather than blanking its value; the name
            ' is still read, but no products or ranges come out.
            shape.DeleteRow(range.Section, range.Row)
            Dim m = TestHost.Quietly(Function() New nicMaster With {.Master = shape.ContainingMaster})
            Assert.Equal("Cabinet", m.Name)
            Assert.Empty(m.Products)
            Assert.Empty(m.Ranges)
        End Using
    End Sub

    <Fact>
    Public Sub AddProductIndexesTheStencilsProducts()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            ' The dotted part numbers and the two-character "CP" exercise the lookup and prefix
            ' rules checked below.
            SetLists(stencil.Masters("Patch Panel"), "24 port;48 port;Blank", "CP.24;CP.48;CP")
            Dim products As New nicProducts()
            TestHost.Quietly(Sub() products.AddProduct(stencil))
            ' Products keep reading order: the cabinet's two come first, then the patch panel's
            ' three from its edited lists.
            Dim all = {"NR-42-68", "NR-42-88", "CP.24", "CP.48", "CP", "FO-1U-12", "FO-2U-24", "PC-6A-1", "PC-6A-2", "VF-4", "VM-8"}
            Assert.Equal(all, PartNumbers(products.Products))
            ' Part numbers of two characters or fewer are not looked up by number.
            Assert.Equal(all.Where(Function(n) n <> "CP").OrderBy(Function(n) n, StringComparer.Ordinal), products.ListOfProducts.Keys)
            ' The prefix index includes the short "CP" even though the number index leaves it out;
            ' its keys come out in sorted order.
            Assert.Equal({"CP", "CP.24", "CP.48"}, products.ListOfPrefixes("CP").Keys.ToArray())
            Dim copper = {"CP.24", "CP.48", "CP", "PC-6A-1", "PC-6A-2"}
            ' Ranges and product lines keep reading order, so the patch panel's products precede
            ' the patch cord's.
            Assert.Equal(copper, PartNumbers(products.ListOfRanges("Cat6A")))
            Assert.Equal(copper, PartNumbers(products.ListOfProductLines("Copper")))
            ' Master and stencil keys come out sorted by name, unlike Products, which follows
            ' reading order.
            Dim masters = {"Cabinet", "Fibre Enclosure", "Patch Cord", "Patch Panel", "Voice Frame", "Voice Module"}
            Assert.Equal(masters, products.ListOfMasters.Keys.ToArray())
            Assert.Equal({"Nortavel.vss"}, products.ListOfStencils.Keys.ToArray())
            Assert.Equal(masters, products.ListOfStencils("Nortavel.vss").Keys.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AddProductSkipsAStencilItHasAlready()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            Dim products As New nicProducts()
            ' Known stencils are looked up by document file name.
            Assert.False(products.ContainsStencil("Nortavel.vss"))
            TestHost.Quietly(Sub() products.AddProduct(stencil))
            Assert.True(products.ContainsStencil("Nortavel.vss"))
            ' Read again, its masters would be listed twice under the stencil: an error box.
            TestHost.Quietly(Sub() products.AddProduct(stencil))
            ' Ten products after two reads shows the second call added nothing.
            Assert.Equal(10, products.Products.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Each master keeps its own products; a range or product line lists those of all its masters,
    ''' a frame's sub-shape product under its own range; a stencil of masters known already is read again.
    ''' </summary>
    <Fact>
    Public Sub AddProductKeepsEachMastersProductsAndReadsAStencilAgain()
        Using host As New TestHost()
            ' A renamed copy of the stencil in the temp folder, with a product sub-shape added to
            ' the Voice Frame master.
            Dim kit = IO.Path.Combine(IO.Path.GetTempPath(), "MineRoKit.vss")
            ' This is the exact markup of the frame's part-number cell; the Replace appends a
            ' sibling Shape right after it.
            Dim frame = "<Cell N=""Prop.PartNumber.Format"" F='""VF-4""'/>"
            IO.File.WriteAllText(kit, IO.File.ReadAllText(TestHost.DataFile("Nortavel.vss")).Replace(frame, frame &
                "<Shape><Cell N=""Prop.ProductLine"" F='""Voice Connectivity""'/><Cell N=""Prop.Range"" F='""Cat6A""'/><Cell N=""Prop.Quantity"" F=""1""/>" &
                "<Cell N=""Prop.ProductDescription.Format"" F='""Cat6A insert""'/><Cell N=""Prop.PartNumber.Format"" F='""CI-6A""'/></Shape>"))
            Dim products As New nicProducts()
            TestHost.Quietly(Sub() products.AddProduct(host.App.Documents.OpenEx(kit, Visio.VisOpenSaveArgs.visOpenRO)))
            ' This copy keeps the stencil's own lists, because SetLists was not called, so the
            ' patch panel has two products.
            Assert.Equal(2, products.ListOfMasters("Patch Panel").CountOfProducts)
            ' The sub-shape's product follows the master's own product in the master's list.
            Assert.Equal({"VF-4", "CI-6A"}, PartNumbers(products.ListOfMasters("Voice Frame").Products))
            ' CI-6A is listed under Cat6A, its own range, although its frame, VF-4, sits under
            ' VoiceLink.
            Assert.Equal({"CP-24-6A", "CP-48-6A", "PC-6A-1", "PC-6A-2", "CI-6A"}, PartNumbers(products.ListOfRanges("Cat6A")))
            Assert.Equal({"VF-4", "VM-8"}, PartNumbers(products.ListOfRanges("VoiceLink")))
            ' One product line collects the products of both masters: the frame's two, then the
            ' module's.
            Assert.Equal({"VF-4", "CI-6A", "VM-8"}, PartNumbers(products.ListOfProductLines("Voice Connectivity")))

            ' Its masters all came from the other stencil: it brings no product, so it is read each time.
            Dim stencil = host.OpenStencil()
            TestHost.Quietly(Sub() products.AddProduct(stencil))
            TestHost.Quietly(Sub() products.AddProduct(stencil))
            ' After two reads, the stencil's entry still holds six masters, not twelve.
            Assert.Equal(6, products.ListOfStencils("Nortavel.vss").Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddProductsReadsOnlyNortavelStencils()
        Using host As New TestHost()
            Dim stencil = host.OpenStencil()
            Dim products As New nicProducts()
            ' Company is the stencil document's own property; with a different value, AddProducts
            ' adds nothing.
            stencil.Company = "Someone Else"
            TestHost.Quietly(Sub() products.AddProducts(New String() {"Nortavel.vss"}))
            Assert.Empty(products.Products)
            stencil.Company = "Nortavel Cabling Solutions"
            ' After the company is set, the same name is read and added, so the check is made on
            ' each call rather than remembered.
            TestHost.Quietly(Sub() products.AddProducts(New String() {"Nortavel.vss"}))
            Assert.Equal({"Nortavel.vss"}, products.ListOfStencils.Keys.ToArray())
        End Using
    End Sub

End Class
