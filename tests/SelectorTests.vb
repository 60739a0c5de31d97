Imports System.IO
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>The product selector, search and options tabs of the MineRo Explorer panel.</summary>
Public Class SelectorTests

    ''' <summary>
    ''' These settings persist; the tests that change them restore the saved value in a Finally
    ''' block and save again.
    ''' </summary>
    Private Shared ReadOnly Settings As Global.MineRo.MySettings = Global.MineRo.MySettings.Default
    ''' <summary>
    ''' The two open flags add up to read-only plus docked into the active drawing window; the sum
    ''' fits in a Short.
    ''' </summary>
    Private Const Docked As Short = Visio.VisOpenSaveArgs.visOpenRO + Visio.VisOpenSaveArgs.visOpenDocked

    ''' <summary>
    ''' A Nortavel drawing with its panel showing the selector tab; the stencils are docked one by
    ''' one, each once the products are read.
    ''' </summary>
    Private Shared Function Panel(ByVal host As TestHost, ByVal ParamArray stencils As String()) As nicAnchorBar
        ' Makes a new drawing the active document, whose drawing object supplies the panel.
        StartTests.NewDrawing(host, True)
        Dim bar = host.AddIn.AppEventSink.GetDrawing(host.App.ActiveDocument).AnchorBar()
        ' The selector tab is chosen before any stencil opens: the refresh test shows that a
        ' stencil docked while another tab is showing leaves the bands empty.
        bar.tbcMain.SelectedTab = bar.tpgSelector
        TestHost.Quietly(Sub()
                             ' Pump keeps processing messages until the four band nodes exist;
                             ' only then is the next stencil opened, so each stencil's read
                             ' follows the one before.
                             TestHost.Pump(Function() bar.tvwSelector.Nodes.Count = 4)
                             For Each file In stencils
                                 host.App.Documents.OpenEx(file, Docked)
                                 TestHost.Pump(Function() bar.tvwSelector.Nodes.Count = 4)
                             Next
                         End Sub)
        Return bar
    End Function

    Private Shared Function AllNodes(ByVal nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        ' Flattens the tree depth-first, each node before its children and siblings in order, so a
        ' search meets nodes of the first band before later bands.
        Return nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(AllNodes(n.Nodes)))
    End Function

    ''' <summary>The first node (bands first) of the product of that part number.</summary>
    Private Shared Function ProductNode(ByVal bar As nicAnchorBar, ByVal partNumber As String) As TreeNode
        ' First throws if no product node carries that part number.
        Return AllNodes(bar.tvwSelector.Nodes).First(Function(n) TypeOf n.Tag Is nicProduct AndAlso DirectCast(n.Tag, nicProduct).PartNumber = partNumber)
    End Function

    Private Shared Function Texts(ByVal nodes As TreeNodeCollection) As String()
        Return nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    Private Shared Function PartNumberOf(ByVal shape As Visio.Shape) As String
        Return shape.CellsU("Prop.PartNumber").ResultStr("")
    End Function

    <Fact>
    Public Sub DockedNortavelStencilsFillTheFourBands()
        ' This copy has a different company, and every quoted formula starting "NR- now starts
        ' "OT-, so none of its products may appear in the bands below.
        Dim other = Path.Combine(Path.GetTempPath(), "OtherCabling.vss")
        File.WriteAllText(other, File.ReadAllText(TestHost.DataFile("Nortavel.vss")).Replace("Nortavel Cabling Solutions", "Other Cabling").Replace("""NR-", """OT-"))
        Using host As New TestHost()
            ' The other stencil is docked first, then the Nortavel one.
            Dim bar = Panel(host, other, TestHost.DataFile("Nortavel.vss"))
            Dim bands = bar.tvwSelector.Nodes
            Assert.Equal({"By Product Line / Master : Range", "By Range / Master : Product Line", "By Stencil / Master", "By Part Number"}, Texts(bands))
            Assert.Equal({"Cabinets", "Copper", "Fibre", "Voice Connectivity"}, Texts(bands(0).Nodes))
            ' Within Copper, masters keep reading order, Patch Panel before Patch Cord, each shown
            ' with its product line.
            Assert.Equal({"Patch Panel : Copper", "Patch Cord : Copper"}, Texts(bands(0).Nodes(1).Nodes))
            ' A product node shows its full description, then " - " and its range.
            Assert.Equal({"CP-24-6A : 24 port Cat6A patch panel - Cat6A", "CP-48-6A : 48 port Cat6A patch panel - Cat6A"}, Texts(bands(0).Nodes(1).Nodes(0).Nodes))
            Assert.Equal({"Cat6A", "NetRack", "OptiLink", "VoiceLink"}, Texts(bands(1).Nodes))
            Assert.Equal({"Nortavel Cabling"}, Texts(bands(2).Nodes))
            Assert.Equal({"Cabinet", "Fibre Enclosure", "Patch Cord", "Patch Panel", "Voice Frame", "Voice Module"}, Texts(bands(2).Nodes(0).Nodes))
            ' The part-number band is flat and sorted, with no OT- numbers.
            Assert.Equal({"CP-24-6A", "CP-48-6A", "FO-1U-12", "FO-2U-24", "NR-42-68", "NR-42-88", "PC-6A-1", "PC-6A-2", "VF-4", "VM-8"}, Texts(bands(3).Nodes))
            ' The stencil's group node counts its six masters.
            Assert.Equal(6, DirectCast(bands(2).Nodes(0).Tag, nicGroup).Items)
            Assert.Equal(10, bar.Drawing.Products.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SelectingAProductShowsItAndGivesItsPartNumberToTheMaster()
        Using host As New TestHost()
            Dim bar = Panel(host, TestHost.DataFile("Nortavel.vss"))
            Dim stencil = host.App.Documents(TestHost.DataFile("Nortavel.vss"))
            ' The stencil is closed, so the selection below must reopen it.
            TestHost.Quietly(Sub() stencil.Close())
            Dim node = ProductNode(bar, "CP-48-6A")
            ' Selecting the node shows the product in the grid, clears the picture, reopens and
            ' docks the stencil, and points the master at the product.
            TestHost.Quietly(Sub() bar.tvwSelector.SelectedNode = node)
            Assert.Same(node.Tag, bar.prgSelector.SelectedObject)
            Assert.Null(bar.pcbPoduct.Image)
            stencil = host.App.Documents(TestHost.DataFile("Nortavel.vss"))
            Dim names As Array = Nothing
            host.App.ActiveWindow.DockedStencils(names)
            Assert.Contains(stencil.FullName, names.Cast(Of String)())
            Dim master = stencil.Masters.ItemU("Patch Panel")
            ' INDEX is zero-based, so INDEX(1, "CP-24-6A;CP-48-6A") picks the second entry,
            ' CP-48-6A.
            Assert.Equal("=INDEX(1,Prop.PartNumber.Format)", master.Shapes(1).CellsU("Prop.PartNumber").FormulaU)
            Dim shape = TestHost.Quietly(Function() host.App.ActivePage.Drop(master, 3, 3))
            ' A shape dropped from the master evaluates that formula to the chosen part number.
            Assert.Equal("CP-48-6A", PartNumberOf(shape))

            ' The master, product line and band nodes also show their tags in the grid.
            For Each n In {node.Parent, node.Parent.Parent, node.Parent.Parent.Parent}
                bar.tvwSelector.SelectedNode = n
                Assert.Same(n.Tag, bar.prgSelector.SelectedObject)
            Next
            Assert.IsType(Of nicMaster)(node.Parent.Tag)
            Assert.IsType(Of nicBand)(node.Parent.Parent.Parent.Tag)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshReadsAStencilDockedWhileTheProductsWereBeingRead()
        Using host As New TestHost()
            StartTests.NewDrawing(host, True)
            Dim bar = host.AddIn.AppEventSink.GetDrawing(host.App.ActiveDocument).AnchorBar()
            ' The stencil is docked while the selector tab is not showing.
            host.App.Documents.OpenEx(TestHost.DataFile("Nortavel.vss"), Docked)
            TestHost.Pump(Function() bar.tvwSelector.Nodes.Count = 4)
            ' The bands are built but stay empty.
            Assert.Empty(bar.tvwSelector.Nodes(0).Nodes)
            bar.tbcMain.SelectedTab = bar.tpgSelector
            ' Refresh, with the tab now showing, reads the docked stencil and fills the four
            ' product lines.
            TestHost.Quietly(Sub() bar.RefreshToolStripMenuItem.PerformClick())
            TestHost.Pump(Function() bar.tvwSelector.Nodes.Count = 4)
            Assert.Equal(4, bar.tvwSelector.Nodes(0).Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SearchFindsProductsByEachFieldAndSelectsTheResult()
        Using host As New TestHost()
            Dim bar = Panel(host, TestHost.DataFile("Nortavel.vss"))
            bar.tbcMain.SelectedTab = bar.tpgSearch
            ' Each row gives the field, the match text and the expected part numbers, sorted and
            ' space-joined; "CP-" and "Fibre" show partial matches. In Custom, key:value pairs are
            ' separated by semicolons: P matches "nr-42-88" against NR-42-88 regardless of case,
            ' the x pair adds nothing, and the hits of all pairs are combined.
            Dim searches = {New Object() {"Part Number", "CP-", "CP-24-6A CP-48-6A"},
                            New Object() {"Description", "patch cord", "PC-6A-1 PC-6A-2"},
                            New Object() {"Master Name", "Fibre", "FO-1U-12 FO-2U-24"},
                            New Object() {"Product Line", "Cabinets", "NR-42-68 NR-42-88"},
                            New Object() {"Range", "Cat6A", "CP-24-6A CP-48-6A PC-6A-1 PC-6A-2"},
                            New Object() {"Custom", "m:Fibre Enclosure;P:nr-42-88;x:y", "FO-1U-12 FO-2U-24 NR-42-88"}}
            For Each s In searches
                bar.cbbWhat.SelectedItem = s(0)
                bar.txbMatch.Text = CStr(s(1))
                TestHost.Quietly(Sub() bar.btnSearch.PerformClick())
                ' Items are named by part number and sorted, so the order in which results are
                ' listed does not matter.
                Assert.Equal(CStr(s(2)), String.Join(" ", bar.lsvResults.Items.Cast(Of ListViewItem)().Select(Function(i) i.Name).OrderBy(Function(n) n)))
            Next
            Dim result = bar.lsvResults.Items("NR-42-88")
            ' A result shows the full description, then " - " and the range.
            Assert.Equal("NR-42-88 : 42U Cabinet 800x800 - NetRack", result.Text)

            ' Selecting a result shows it in the search grid, selects the same product's node in
            ' the selector tree, and sets the Cabinet master's part number.
            TestHost.Quietly(Sub() result.Selected = True)
            Assert.Same(result.Tag, bar.prgSearch.SelectedObject)
            Assert.Same(result.Tag, bar.tvwSelector.SelectedNode.Tag)
            Dim master = host.App.Documents(TestHost.DataFile("Nortavel.vss")).Masters.ItemU("Cabinet")
            Assert.Equal("NR-42-88", PartNumberOf(master.Shapes(1)))
        End Using
    End Sub

    <Fact>
    Public Sub CountsSumTheProductsShapesInPageDocumentAndExplorer()
        Using host As New TestHost()
            Dim bar = Panel(host, TestHost.DataFile("Nortavel.vss"))
            Dim doc = host.App.ActiveDocument
            Dim node = ProductNode(bar, "NR-42-68")
            Dim master = host.App.Documents(TestHost.DataFile("Nortavel.vss")).Masters.ItemU("Cabinet")
            TestHost.Quietly(Sub()
                                 ' Selecting NR-42-68 first gives that part number to the master,
                                 ' so all three drops carry it.
                                 bar.tvwSelector.SelectedNode = node
                                 host.App.ActivePage.Drop(master, 2, 4)
                                 host.App.ActivePage.Drop(master, 5, 4)
                                 ' The third cabinet goes on a new page, so the page count is 2
                                 ' while the document count is 3.
                                 doc.Pages.Add().Drop(master, 2, 4)
                             End Sub)
            ' Deselecting first means the final selection count reflects only Select in Page.
            host.App.ActiveWindow.DeselectAll()
            Using answers As New DialogAnswerer()
                ' The expected messages, in order, are: page count, document count, nothing for
                ' Select in Page, the master's document count, the band's explorer total, and the
                ' warning shown when no node is selected.
                bar.CountInPageToolStripMenuItem.PerformClick()
                bar.CountInDocumentToolStripMenuItem.PerformClick()
                bar.SelectInPageToolStripMenuItem.PerformClick()
                bar.tvwSelector.SelectedNode = node.Parent
                bar.CountInDocumentToolStripMenuItem.PerformClick()
                bar.tvwSelector.SelectedNode = bar.tvwSelector.Nodes(0)
                bar.InExplorerToolStripMenuItem.PerformClick()
                bar.tvwSelector.SelectedNode = Nothing
                bar.CountInPageToolStripMenuItem.PerformClick()
                Assert.Equal({"MineRo: Product : NR-42-68 : 42U Cabinet 600x800" & vbCrLf & "Page : Page-1" & vbCrLf & "Count of Shapes : 2" & vbCrLf & "Sum of Quantity : 2",
                              "MineRo: Product : NR-42-68 : 42U Cabinet 600x800" & vbCrLf & "Document : " & doc.Name & vbCrLf & "Count of Shapes : 3" & vbCrLf & "Sum of Quantity : 3",
                              "MineRo: Master : Cabinet : Cabinets" & vbCrLf & "Document : " & doc.Name & vbCrLf & "Count of Shapes : 3" & vbCrLf & "Sum of Quantity : 3",
                              "Products: 10", "MineRo: Please select a product first"}, answers.Shown)
            End Using
            ' Select in Page selected the two cabinets on the first page.
            Assert.Equal(2, host.App.ActiveWindow.Selection.Count)
        End Using
    End Sub

    <Fact>
    Public Sub WebPageAsksForAProductAndHelpOpensTheHelpFile()
        Using host As New TestHost()
            Dim bar = Panel(host, TestHost.DataFile("Nortavel.vss"))
            Dim record = Path.Combine(Path.GetTempPath(), "MineRo-help.txt")
            ' The record is deleted first, so the wait below sees only this run's file.
            File.Delete(record)
            ' The script writes its first argument into the record file; the test points
            ' MONO_HELP_VIEWER at it, so the help file that the add-in asks to open lands there.
            File.WriteAllText(record & ".sh", "#!/bin/sh" & vbLf & "echo ""$1"" > """ & record & """" & vbLf)
            ' chmod makes the script executable, and the test waits for chmod to finish before
            ' using the script.
            Process.Start("chmod", "+x " & record & ".sh").WaitForExit()
            Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", record & ".sh")
            Using answers As New DialogAnswerer()
                bar.tvwSelector.SelectedNode = Nothing
                ' Web Page needs a product and shows the warning; Help needs no selection and
                ' shows no dialog.
                bar.WebPageToolStripMenuItem.PerformClick()
                bar.HelpToolStripMenuItem.PerformClick()
                Assert.Equal({"MineRo: Please select a product first"}, answers.Shown)
            End Using
            ' The variable is cleared so later tests use the default viewer.
            Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", Nothing)
            ' The viewer runs on its own, so the test waits for the file to appear.
            TestHost.Pump(Function() File.Exists(record))
            ' Only the file name is compared, since the folder depends on where the help file is
            ' installed.
            Assert.Equal("MineRo.htm", Path.GetFileName(File.ReadAllText(record).Trim()))
        End Using
    End Sub

    <Fact>
    Public Sub CountryChosenIsSavedAndWrittenToTheDrawing()
        ' The user's saved country is restored in Finally, because choosing one saves it.
        Dim saved = Settings.DefaultCountry
        Try
            Using host As New TestHost()
                Dim bar = Panel(host)
                ' The combo lists the configured countries in the same order.
                Assert.Equal(Settings.Countries.Cast(Of String)(), bar.CountryCombo.Items.Cast(Of String)())
                TestHost.Quietly(Sub() bar.CountryCombo.SelectedItem = "France")
                Assert.Equal("France", Settings.DefaultCountry)
                ' Reload reads the stored value back, which proves that choosing the country saved
                ' it rather than only changing it in memory.
                Settings.Reload()
                Assert.Equal("France", Settings.DefaultCountry)
                ' The choice is also written to the drawing's document sheet.
                Assert.Equal("France", host.App.ActiveDocument.DocumentSheet.Cells("User.Country").ResultStr(""))
            End Using
        Finally
            Settings.DefaultCountry = saved
            ' Save persists the restored value again.
            Settings.Save()
        End Try
    End Sub

End Class
