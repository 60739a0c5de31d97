' Builds a bill of materials for whatever node is selected in the explorer tree, shows it in a
' list view, and lets the user copy it as tab-separated text or send it to Excel. On selection,
' _BOM is replaced with an empty list, getBOMItems walks the tree beneath the node adding
' quantities per part number, and the list view is rebuilt from those totals and the drawing's
' product tables. Clipboard copy and Excel export share CopyTheListToClipboard, and the export
' then pastes whatever that call left on the clipboard. The remaining menu handlers pick a scope
' and a show/hide flag, and four routines write those flags into User cells on the shapes that
' GetTreeItems returns.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices.Marshal

Imports System.ComponentModel

Imports Microsoft
Imports Microsoft.Win32
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Microsoft.VisualStudio.Tools.Applications

Partial Public Class nicAnchorBar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The tag's type decides how deep the walk starts. Document and nicDrawing nodes hold page
    ''' nodes whose children are item nodes, so those branches go down two levels. A Page node's
    ''' children are already item nodes. Any other node is handed to getBOMItems itself.
    ''' </summary>
    Private Sub tvwExplorer_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwExplorer.AfterSelect
        Try
            Dim vPage As Visio.Page = Nothing
            Dim vDoc As Visio.Document = Nothing
            ' A fresh list on every selection keeps totals from one node out of the next. The
            ' SortedList orders its keys with the default string comparer, so rows are added in
            ' part-number order.
            _BOM = New SortedList(Of String, Integer)

            If TypeOf e.Node.Tag Is Visio.Document Then
                vDoc = e.Node.Tag
                For Each pageNode As TreeNode In e.Node.Nodes
                    vPage = pageNode.Tag
                    For Each node As TreeNode In pageNode.Nodes
                        getBOMItems(node, _BOM)
                    Next
                Next
            Else
                If TypeOf e.Node.Tag Is nicDrawing Then
                    Dim nDWG = CType(e.Node.Tag, nicDrawing)
                    vDoc = nDWG.Document
                    For Each pageNode As TreeNode In e.Node.Nodes
                        vPage = pageNode.Tag
                        For Each node As TreeNode In pageNode.Nodes
                            getBOMItems(node, _BOM)
                        Next
                    Next
                Else
                    If TypeOf e.Node.Tag Is Visio.Page Then
                        vPage = e.Node.Tag
                        For Each node As TreeNode In e.Node.Nodes
                            getBOMItems(node, _BOM)
                        Next
                    Else
                        ' Nodes whose tag is not a String are skipped by getBOMItems, so selecting
                        ' such a node gives an empty list.
                        getBOMItems(e.Node, _BOM)
                    End If
                End If
            End If

            With ListViewBOM
                ' Clear removes columns as well as items, so the columns are added again on every
                ' selection.
                .Clear()
                .View = View.Details
                .FullRowSelect = True
                .HideSelection = False
                .ShowItemToolTips = True

                ' Drops the comparer that a column click may have installed, so a new selection
                ' does not reuse the previous column sort.
                .ListViewItemSorter = Nothing

                ' Widths are fractions of the control's current width and add up to 2.75 times
                ' that width, so the list scrolls sideways. For a width of 400 this gives 60, 120,
                ' 200, 200, 200, 200 and 120 pixels.
                .Columns.Add("Qty", CInt(ListViewBOM.Width * 0.15))
                .Columns.Add("Part Number", CInt(ListViewBOM.Width * 0.3))
                .Columns.Add("Product Description", CInt(ListViewBOM.Width * 0.5))
                .Columns.Add("Product Line", CInt(ListViewBOM.Width * 0.5))
                .Columns.Add("Range", CInt(ListViewBOM.Width * 0.5))
                .Columns.Add("Group", CInt(ListViewBOM.Width * 0.5))
                .Columns.Add("Manufacturer", CInt(ListViewBOM.Width * 0.3))

                For Each vKVP In _BOM
                    ' The part number becomes the item's key (Name) and the quantity is its
                    ' visible text, so the first column shows Qty. Image index 0 is requested for
                    ' every row.
                    Dim itm As ListViewItem = .Items.Add(vKVP.Key, vKVP.Value.ToString, 0)
                    ' Rows for these two keys keep only their quantity and get no product columns
                    ' or tag.
                    If vKVP.Key <> "0.0000" And vKVP.Key <> "" Then
                        Dim _prod As nicProduct = Nothing
                        ' Main products are checked before sub-products. getBOMItems registers
                        ' sub-products while counting, so any part it counted that is missing from
                        ' Products can be found here.
                        If theDrawing.ListOfProducts.ContainsKey(vKVP.Key) Then
                            _prod = theDrawing.ListOfProducts.Item(vKVP.Key)
                        ElseIf theDrawing.ListOfSubProducts.ContainsKey(vKVP.Key) Then
                            _prod = theDrawing.ListOfSubProducts.Item(vKVP.Key)
                        End If
                        ' A part found in neither table also stays as a quantity-only row.
                        If _prod IsNot Nothing Then
                            itm.SubItems.Add(_prod.PartNumber)
                            itm.SubItems.Add(_prod.Description)
                            itm.SubItems.Add(_prod.ProductLine)
                            itm.SubItems.Add(_prod.Range)
                            ' The Group column falls back to the description when the product has
                            ' no master.
                            If _prod.Master IsNot Nothing Then
                                itm.SubItems.Add(_prod.Master.Name)
                            Else
                                itm.SubItems.Add(_prod.Description)
                            End If
                            ' The Manufacturer column gets the same fixed text on every row.
                            itm.SubItems.Add("Nortavel")
                            itm.Tag = _prod
                            ' For a quantity of 3 the tooltip reads "3 * " followed by the
                            ' product's full description.
                            itm.ToolTipText = vKVP.Value.ToString & " * " & _prod.FullDescription
                        End If
                    End If
                Next
            End With

        Catch ex As Exception
            ' An exception partway through leaves the list filled only up to the failing row.
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the quantity of the item behind nodIn to bom under its part number, then recurses into
    ''' the child nodes. A non-String tag ends the walk at that node, and none of its children are
    ''' visited. For example, two counted items of part P with quantities 2 and 3 leave bom(P) = 5.
    ''' </summary>
    Private Sub getBOMItems(ByVal nodIn As TreeNode, ByRef bom As SortedList(Of String, Integer))
        Try
            Dim itemID As String
            If Not TypeOf (nodIn.Tag) Is String Then Exit Sub
            itemID = nodIn.Tag.ToString
            ' Item nodes are tagged with the item's UniqueID. Only the first match is used.
            If theDrawing.Items.Any(Function(x) x.UniqueID = itemID) Then
                Dim anItem = theDrawing.Items.First(Function(x) x.UniqueID = itemID)
                ' Items that fail the shape check or have a quantity of zero or less are not
                ' counted. Their child nodes are still walked.
                If theDrawing.IsNicShape(anItem.Shape) And anItem.Quantity > 0 Then
                    If bom.ContainsKey(anItem.NICProduct.PartNumber) Then
                        bom(anItem.NICProduct.PartNumber) = bom(anItem.NICProduct.PartNumber) + anItem.Quantity
                    Else
                        bom.Add(anItem.NICProduct.PartNumber, anItem.Quantity)
                    End If
                    ' Parts that are absent from Products are recorded once in ListOfSubProducts,
                    ' and the ContainsKey test prevents a duplicate-key error when the same part
                    ' appears again.
                    If Not theDrawing.Products.Any(Function(x) x.PartNumber = anItem.NICProduct.PartNumber) Then
                        If Not theDrawing.ListOfSubProducts.ContainsKey(anItem.NICProduct.PartNumber) Then theDrawing.ListOfSubProducts.Add(anItem.NICProduct.PartNumber, anItem.NICProduct)
                    End If
                End If

                ' Recursion lets a node's totals include every nested item beneath it.
                For Each node As TreeNode In nodIn.Nodes
                    getBOMItems(node, bom)
                Next

            End If
        Catch ex As Exception
            ' Because each recursive call catches its own errors, a failure on one child is
            ' reported and its siblings are still counted.
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any state other than Descending becomes Descending, so the first click on a fresh list sorts
    ''' descending, and each later click toggles. Assigning a new comparer makes the list re-sort by
    ''' the clicked column.
    ''' </summary>
    Private Sub ListViewBOM_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListViewBOM.ColumnClick

        ' Figure out and set the new sorting order. 
        If ListViewBOM.Sorting = SortOrder.Descending Then
            ListViewBOM.Sorting = SortOrder.Ascending
        Else
            ListViewBOM.Sorting = SortOrder.Descending
        End If

        ' Create a comparer. 
        ListViewBOM.ListViewItemSorter = New ListViewItemComparer(e.Column)
    End Sub

    Private Sub ListViewBOM_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewBOM.SelectedIndexChanged
        Try
            If ListViewSelection.SelectedItems.Count = 0 Then Exit Sub

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    Private Sub CopyToClipboardToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToClipboardToolStripMenuItem.Click
        CopyListToClipboard()
    End Sub

    ''' <summary>
    ''' The same method is reused by the Excel export, and errors from it are reported here as well
    ''' as inside it.
    ''' </summary>
    Private Sub CopyListToClipboard()
        Try
            CopyTheListToClipboard(ListViewBOM)
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one tab-separated line of column headers, then one line per item holding its text and
    ''' subitem texts. CR and LF inside a cell are turned into spaces so each row stays on one
    ''' pasted line. For example, a row might read "3", tab, "P1", tab, and so on. Quantity-only
    ''' rows produce fewer fields than the header.
    ''' </summary>
    Private Sub CopyTheListToClipboard(ByVal lvw As ListView)
        Try
            With lvw
                Dim clipText As String = ""
                ' VB array bounds are inclusive, so this gives Items.Count + 1 rows, with row 0
                ' for the headers and item i in row i + 1.
                Dim theText(.Items.Count, .Columns.Count - 1) As String

                For t = 0 To .Columns.Count - 1
                    theText(0, t) = .Columns(t).Text
                    If clipText.Length = 0 Then
                        clipText = .Columns(t).Text
                    Else
                        clipText = clipText & vbTab & .Columns(t).Text
                    End If
                Next
                For Each itm As ListViewItem In .Items
                    theText(itm.Index + 1, 0) = itm.Text.Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, " ")
                    clipText = clipText & vbCrLf & itm.Text.Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, " ")
                    For i = 1 To itm.SubItems.Count - 1
                        theText(itm.Index + 1, i) = itm.SubItems(i).Text.Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, " ")
                        clipText = clipText & vbTab & itm.SubItems(i).Text.Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, " ")
                    Next
                Next

                ' Only plain text is placed on the clipboard, which is what both the Excel paste
                ' and pasting into other applications rely on.
                Dim dataObj As New DataObject
                dataObj.SetText(clipText)
                Clipboard.SetDataObject(dataObj)
            End With
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' All three Help menu items open the same help namespace.
    ''' </summary>
    Private Sub HelpToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem.Click
        Help.ShowHelp(Me, HelpProvider1.HelpNamespace)
    End Sub

    Private Sub HelpToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem1.Click
        Help.ShowHelp(Me, HelpProvider1.HelpNamespace)
    End Sub

    Private Sub HelpToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem2.Click
        Help.ShowHelp(Me, HelpProvider1.HelpNamespace)
    End Sub

    ''' <summary>
    ''' A form wider than it is tall lays the three splitters out side by side, and a square or
    ''' taller form stacks them. For example, 800 by 300 gives Vertical. Only spcDocument is
    ''' checked, on the assumption that the other two were set with it.
    ''' </summary>
    Private Sub nicAnchorBar_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            If Me.Width > Me.Height Then
                If spcDocument.Orientation <> Orientation.Vertical Then
                    spcDocument.Orientation = Orientation.Vertical
                    spcSelector.Orientation = Orientation.Vertical
                    spcDetail.Orientation = Orientation.Vertical
                End If
            Else
                If spcDocument.Orientation <> Orientation.Horizontal Then
                    spcDocument.Orientation = Orientation.Horizontal
                    spcSelector.Orientation = Orientation.Horizontal
                    spcDetail.Orientation = Orientation.Horizontal
                End If
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    Private Sub CheckBoxZoom_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxZoom.CheckedChanged
        If CheckBoxZoom.Checked Then
            pcbPoduct.SizeMode = PictureBoxSizeMode.Zoom
        Else
            pcbPoduct.SizeMode = PictureBoxSizeMode.CenterImage
        End If
    End Sub

    Private Sub ExportToExcelToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportToExcelToolStripMenuItem.Click
        ExportToExcel()
    End Sub

    Private Sub ExportToExcel()
        ' Excel is used late-bound through Object, so none of the calls below are checked at
        ' compile time. If Excel cannot be reached, the method returns before touching the
        ' clipboard or the culture.
        Dim ExcelApp As Object = GetExcelApp()
        If ExcelApp Is Nothing Then Exit Sub
        ' The current culture is captured before any change so that both the success path and the
        ' catch path can restore it.
        Dim currentCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Try
            CopyTheListToClipboard(ListViewBOM)
            ' This exit happens before the culture is changed, so nothing needs restoring.
            If Not Clipboard.ContainsText Then Exit Sub

            ' Excel calls are made under en-US for the duration of the export and reset
            ' afterwards.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

            ExcelApp.Visible = True
            If ExcelApp.ActiveWindow IsNot Nothing Then ExcelApp.ActiveWindow.Activate()
            ExcelApp.Workbooks.Add()

            ' Pastes the text left by CopyTheListToClipboard into the new workbook's active sheet,
            ' where the tabs and line breaks become cells and rows.
            ExcelApp.ActiveSheet.Paste()
            Try
                ' CurrentRegion grows from the pasted selection to the block of filled cells,
                ' which becomes the table's range.
                Dim newRange As Object = ExcelApp.Selection.CurrentRegion

                ' In Excel's ListObjects.Add, the first 1 marks the source as a range and the last
                ' 1 says the first row holds headers.
                Dim ob As Object = ExcelApp.ActiveSheet.ListObjects.Add(1, newRange, , 1)
                ob.Name = "Table1"

                ' The name assigned just above is used to select and style the table.
                ExcelApp.Range("Table1[#All]").Select()
                ExcelApp.ActiveSheet.ListObjects("Table1").TableStyle = "TableStyleMedium2"
            Catch
            End Try
            System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
        Catch ex As Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
            ' The clipboard route does not depend on Excel automation, so it remains available
            ' when the export fails.
            MsgBox("You should still be able to use Copy to Clipboard then Paste in Excel (or any other application)")
        End Try
    End Sub

    ''' <summary>
    ''' First attaches to a running Excel through GetObject, which throws when none is running. It
    ''' then tries to start a new instance. If both fail, it shows a message and returns Nothing,
    ''' which ExportToExcel checks for.
    ''' </summary>
    Private Function GetExcelApp() As Object
        Try
            Return GetObject(, "Excel.Application")
        Catch ex As Exception
            Try
                Return CreateObject("Excel.Application")
            Catch ex1 As Exception
                MessageBox.Show("Unable to open Microsoft Excel")
            End Try
        End Try

        Return Nothing

    End Function

    Private Sub ExportToExcelToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportToExcelToolStripMenuItem1.Click
        ExportToExcel()
    End Sub

    Private Sub CopyToClipboardToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToClipboardToolStripMenuItem1.Click
        CopyListToClipboard()
    End Sub

    Private Sub ToExcelToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToExcelToolStripMenuItem.Click
        ExportToExcel()
    End Sub

    Private Sub ToClipboardToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToClipboardToolStripMenuItem.Click
        CopyListToClipboard()
    End Sub

    ''' <summary>
    ''' selectShape is only called with a node. With no selection the user gets a prompt instead.
    ''' </summary>
    Private Sub ShowToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowToolStripMenuItem1.Click
        If tvwExplorer.SelectedNode Is Nothing Then
            MsgBox("Please select an item first", MsgBoxStyle.Information, My.Application.Info.ProductName)
            Exit Sub
        End If
        selectShape(tvwExplorer.SelectedNode, True)
    End Sub

    Private Sub RefreshToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshToolStripMenuItem2.Click
        SyncTreeWithDrawing(True, False)
    End Sub

    ''' <summary>
    ''' Across these handlers, "this and all within" maps to ItemScope.All, "this item only" to
    ''' ItemScope.Parent and "all within" to ItemScope.Children. Show or include passes True, and
    ''' hide or exclude passes False.
    ''' </summary>
    Private Sub TXShowOnThisAndAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXShowOnThisAndAllItemsWithinToolStripMenuItem.Click
        ShowOrHideText(tvwExplorer.SelectedNode, ItemScope.All, True)
    End Sub
    Private Sub TXShowOnThisItemOnlyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXShowOnThisItemOnlyToolStripMenuItem.Click
        ShowOrHideText(tvwExplorer.SelectedNode, ItemScope.Parent, True)
    End Sub
    Private Sub TXShowOnAllItemsWithinThisToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXShowOnAllItemsWithinThisToolStripMenuItem.Click
        ShowOrHideText(tvwExplorer.SelectedNode, ItemScope.Children, True)
    End Sub

    Private Sub TXHideOnThisAndAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXHideOnThisAndAllItemsWithinToolStripMenuItem.Click
        ShowOrHideText(tvwExplorer.SelectedNode, ItemScope.All, False)
    End Sub
    Private Sub TXHideOnThisItemToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXHideOnThisItemToolStripMenuItem.Click
        ShowOrHideText(tvwExplorer.SelectedNode, ItemScope.Parent, False)
    End Sub
    Private Sub TXHideOnAllItemsWithinThisToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXHideOnAllItemsWithinThisToolStripMenuItem.Click
        ShowOrHideText(tvwExplorer.SelectedNode, ItemScope.Children, False)
    End Sub


    Private Sub ADShowForThisAndAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADShowForThisAndAllItemsWithinToolStripMenuItem.Click
        ShowOrHideAssetData(tvwExplorer.SelectedNode, ItemScope.All, True)
    End Sub
    Private Sub ADShowForThisItemToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADShowForThisItemToolStripMenuItem.Click
        ShowOrHideAssetData(tvwExplorer.SelectedNode, ItemScope.Parent, True)
    End Sub
    Private Sub ADShowForAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADShowForAllItemsWithinToolStripMenuItem.Click
        ShowOrHideAssetData(tvwExplorer.SelectedNode, ItemScope.Children, True)
    End Sub

    Private Sub ADHideForThisAndAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADHideForThisAndAllItemsWithinToolStripMenuItem.Click
        ShowOrHideAssetData(tvwExplorer.SelectedNode, ItemScope.All, False)
    End Sub
    Private Sub ADHideForThisItemToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADHideForThisItemToolStripMenuItem.Click
        ShowOrHideAssetData(tvwExplorer.SelectedNode, ItemScope.Parent, False)
    End Sub
    Private Sub ADHideForAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADHideForAllItemsWithinToolStripMenuItem.Click
        ShowOrHideAssetData(tvwExplorer.SelectedNode, ItemScope.Children, False)
    End Sub

    Private Sub DANIncludeForThisAndAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DANIncludeForThisAndAllItemsWithinToolStripMenuItem.Click
        DisplayAssetName(tvwExplorer.SelectedNode, ItemScope.All, True)
    End Sub
    Private Sub DANIncludeForThisItemToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DANIncludeForThisItemToolStripMenuItem.Click
        DisplayAssetName(tvwExplorer.SelectedNode, ItemScope.Parent, True)
    End Sub
    Private Sub DANIncludeForAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DANIncludeForAllItemsWithinToolStripMenuItem.Click
        DisplayAssetName(tvwExplorer.SelectedNode, ItemScope.Children, True)
    End Sub

    Private Sub DANExcludeForThisAndAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DANExcludeForThisAndAllItemsWithinToolStripMenuItem.Click
        DisplayAssetName(tvwExplorer.SelectedNode, ItemScope.All, False)
    End Sub
    Private Sub DANExcludeForThisItemOnlyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DANExcludeForThisItemOnlyToolStripMenuItem.Click
        DisplayAssetName(tvwExplorer.SelectedNode, ItemScope.Parent, False)
    End Sub
    Private Sub DANExcludeForAllItemsWithinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DANExcludeForAllItemsWithinToolStripMenuItem.Click
        DisplayAssetName(tvwExplorer.SelectedNode, ItemScope.Children, False)
    End Sub


    Private Sub DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1.Click
        DisplayPartNumber(tvwExplorer.SelectedNode, ItemScope.All, True)
    End Sub
    Private Sub DPAIncludeForThisItemOnlyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DPAIncludeForThisItemOnlyToolStripMenuItem.Click
        DisplayPartNumber(tvwExplorer.SelectedNode, ItemScope.Parent, True)
    End Sub
    Private Sub DPAIncludeForAllItemsWithinToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DPAIncludeForAllItemsWithinToolStripMenuItem1.Click
        DisplayPartNumber(tvwExplorer.SelectedNode, ItemScope.Children, True)
    End Sub

    Private Sub DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1.Click
        DisplayPartNumber(tvwExplorer.SelectedNode, ItemScope.All, False)
    End Sub
    Private Sub DPAExcludeForThisItemOnlyToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DPAExcludeForThisItemOnlyToolStripMenuItem1.Click
        DisplayPartNumber(tvwExplorer.SelectedNode, ItemScope.Parent, False)
    End Sub
    Private Sub DPAExcludeForAllItemsWithinToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DPAExcludeForAllItemsWithinToolStripMenuItem1.Click
        DisplayPartNumber(tvwExplorer.SelectedNode, ItemScope.Children, False)
    End Sub


    ''' <summary>
    ''' Because the cell is a hide flag, the value is inverted: show writes "=False" and hide writes
    ''' "=True". Shapes without User.HideText are skipped, and a missing node does nothing.
    ''' </summary>
    Private Sub ShowOrHideText(ByVal node As TreeNode, ByVal scope As ItemScope, ByVal bShow As Boolean)
        If node Is Nothing Then Exit Sub
        Dim theItems As List(Of nicItem) = GetTreeItems(node, scope)
        For Each anItm In theItems
            Dim shp = anItm.Shape

            If shp.CellExistsU("User.HideText", Visio.VisExistsFlags.visExistsAnywhere) Then
                shp.Cells("User.HideText").FormulaU = "=" & (Not bShow).ToString
            End If
        Next

    End Sub

    ''' <summary>
    ''' Follows the same pattern as ShowOrHideText, with the flag inverted into User.HideAssetData.
    ''' </summary>
    Private Sub ShowOrHideAssetData(ByVal node As TreeNode, ByVal scope As ItemScope, ByVal bShow As Boolean)
        If node Is Nothing Then Exit Sub
        Dim theItems As List(Of nicItem) = GetTreeItems(node, scope)
        For Each anItm In theItems
            Dim shp = anItm.Shape

            If shp.CellExistsU("User.HideAssetData", Visio.VisExistsFlags.visExistsAnywhere) Then
                shp.Cells("User.HideAssetData").FormulaU = "=" & (Not bShow).ToString
            End If
        Next

    End Sub

    ''' <summary>
    ''' Unlike the hide routines, the flag is written as given, so include writes "=True" into
    ''' User.DisplayAssetNumber.
    ''' </summary>
    Private Sub DisplayAssetName(ByVal node As TreeNode, ByVal scope As ItemScope, ByVal bShow As Boolean)
        If node Is Nothing Then Exit Sub
        Dim theItems As List(Of nicItem) = GetTreeItems(node, scope)
        For Each anItm In theItems
            Dim shp = anItm.Shape

            If shp.CellExistsU("User.DisplayAssetNumber", Visio.VisExistsFlags.visExistsAnywhere) Then
                shp.Cells("User.DisplayAssetNumber").FormulaU = "=" & bShow.ToString
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the flag as given into User.DisplayPartNumber for each item in scope that has the
    ''' cell.
    ''' </summary>
    Private Sub DisplayPartNumber(ByVal node As TreeNode, ByVal scope As ItemScope, ByVal bShow As Boolean)
        If node Is Nothing Then Exit Sub
        Dim theItems As List(Of nicItem) = GetTreeItems(node, scope)
        For Each anItm In theItems
            Dim shp = anItm.Shape

            If shp.CellExistsU("User.DisplayPartNumber", Visio.VisExistsFlags.visExistsAnywhere) Then
                shp.Cells("User.DisplayPartNumber").FormulaU = "=" & bShow.ToString
            End If
        Next
    End Sub


End Class
