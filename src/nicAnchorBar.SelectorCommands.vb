' Drives a Windows Forms panel for Visio: on load it fills the search and country combos, resolves
' the help file, adds the drawing's root node to tvwExplorer, then syncs products and the tree.
' Dragging a master or product from tvwSelector or pcbPoduct opens its stencil if needed, stores
' the master and product on theDrawing, and starts a copy drag. Explorer nodes are turned into a
' selected, optionally zoomed shape or a shown page. Count and select menus scan theDrawing.Items
' by master name or part number. The country is kept in step between CountryCombo, My.Settings and
' theDrawing.
Imports Microsoft.Office
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Collections
Imports System.Linq.Enumerable
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class nicAnchorBar
    Inherits System.Windows.Forms.Form

#Region "Member Variables"
#End Region

    ''' <summary>
    ''' The steps run in a set order: combos first, then the help path, then the root explorer node,
    ''' and only then SyncProducts followed by SyncTreeWithDrawing(False, False). The root node's
    ''' key is the document sheet's unique ID, which visGetOrMakeGUID creates if the sheet has none.
    ''' Its Tag is theDrawing itself.
    ''' </summary>
    Private Sub nicAnchorBar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sl As String
        Dim daCombo As ComboBox

        daCombo = Me.cbbWhat
        ' The trailing numbers are the SelectedIndex each entry gets from the order it is added,
        ' so inserting or reordering entries shifts those indices.
        daCombo.Items.Add("Part Number")            '0
        daCombo.Items.Add("Description")            '1
        daCombo.Items.Add("Master Name")            '2
        daCombo.Items.Add("Product Line")           '3
        daCombo.Items.Add("Range")                  '4
        daCombo.Items.Add("Custom")                 '5
        ' Both Text and SelectedIndex point at the first entry, so "Part Number" is the starting
        ' choice.
        daCombo.Text = daCombo.Items(0)
        daCombo.SelectedIndex = 0
        daCombo = Nothing

        daCombo = Me.CountryCombo
        ' The list is cleared first so that it holds exactly the entries of My.Settings.Countries
        ' each time Load runs.
        daCombo.Items.Clear()

        For Each sl In My.Settings.Countries
            daCombo.Items.Add(sl.ToString)
        Next
        ' Setting Text can raise CountryCombo_SelectedIndexChanged; that handler only saves when
        ' the text differs from DefaultCountry, so this assignment does not re-save the setting.
        daCombo.Text = My.Settings.DefaultCountry.ToString
        daCombo = Nothing

        Dim strHelpFile As String
        ' The help path starts as the bare resource name. A copy in the current directory wins,
        ' then one in the application folder. If neither exists the bare name is kept, for example
        ' "app.chm" rather than a full path.
        strHelpFile = My.Resources.HelpFileName
        Me.HelpProvider1.HelpNamespace = strHelpFile
        If System.IO.File.Exists(System.IO.Path.Combine(My.Computer.FileSystem.CurrentDirectory, strHelpFile)) Then
            Me.HelpProvider1.HelpNamespace = System.IO.Path.Combine(My.Computer.FileSystem.CurrentDirectory, strHelpFile)
        ElseIf System.IO.File.Exists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, strHelpFile)) Then
            Me.HelpProvider1.HelpNamespace = System.IO.Path.Combine(My.Application.Info.DirectoryPath, strHelpFile)
        End If

        ' The root node is made the selected node, so later explorer actions begin from the
        ' drawing itself.
        Dim daNode As TreeNode

        daNode = Me.tvwExplorer.Nodes.Add(theDrawing.Document.DocumentSheet.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID), theDrawing.Document.Name)
        daNode.Tag = theDrawing
        daNode.ImageIndex = 0
        daNode.SelectedImageIndex = daNode.ImageIndex
        Me.tvwExplorer.SelectedNode = daNode

        ' Products are synced before the tree; the Refresh menu makes the same tree call with True
        ' as the first argument.
        SyncProducts()
        SyncTreeWithDrawing(False, False)
    End Sub

    Private Sub tvwSelector_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles tvwSelector.ItemDrag
        ' Only left-button drags start a drop. The node goes into _selNode because nodeDrag reads
        ' the field rather than a parameter.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Me._selNode = e.Item
            Call nodeDrag()
        End If
    End Sub

    ''' <summary>
    ''' Starts a drag from _selItem, which pcbPoduct_MouseDown triggers. Only a nicProduct tag is
    ''' handled, and it sets both DragSource and DragProduct.
    ''' </summary>
    Private Sub itemDrag()
        Dim selMst As nicMaster
        Dim selProd As nicProduct

        selMst = Nothing
        selProd = Nothing

        Try
            If Not Me._selItem Is Nothing Then
                '
                ' initialize global variables so when drag
                ' is dropped they know which master to drop
                ' and which product that master represents
                '
                theDrawing.DragSource = Nothing
                theDrawing.DragProduct = Nothing
                If Not Me._selItem Is Nothing Then
                    ' Any tag other than nicProduct leaves both drag fields cleared, and no drag
                    ' starts.
                    If TypeOf Me._selItem.Tag Is nicProduct Then
                        Dim selMaster As Visio.Master
                        selProd = CType(Me._selItem.Tag, nicProduct)
                        ' Open documents are matched by name without regard to case through
                        ' ToUpper. If none matches, the stencil is opened from StencilFullName
                        ' read-only and docked; the two flags are distinct bits, so adding them
                        ' combines them.
                        If Not visioApplication.Documents.Cast(Of Visio.Document).Any(Function(d As Visio.Document) d.Name.ToUpper = selProd.StencilName.ToUpper) Then
                            visioApplication.Documents.OpenEx(selProd.StencilFullName, Visio.VisOpenSaveArgs.visOpenRO + Visio.VisOpenSaveArgs.visOpenDocked)
                        End If
                        ' Documents is indexed by StencilName, so the opened stencil's Name must
                        ' equal StencilName. ItemU looks the master up by its universal name; a
                        ' missing master raises a COMException, which is caught below.
                        selMaster = visioApplication.Documents(selProd.StencilName).Masters.ItemU(selProd.MasterName)
                        theDrawing.DragSource = selMaster
                        theDrawing.DragProduct = selProd
                        ' DoDragDrop is modal and returns only after the drop ends, so the drag
                        ' fields must be set before this call for the drop side to read them.
                        Me.DoDragDrop(selMaster, DragDropEffects.Copy)
                    End If
                End If
            End If
        Catch anAppEx As ApplicationException
            ' Only ApplicationException and COMException are logged and shown here; any other
            ' exception propagates to the event handler that called this method.
            LogException(anAppEx)
            DisplayException(Globals.ThisAddIn.Application, anAppEx)
        Catch aCOMx As COMException
            LogException(aCOMx)
            DisplayException(Globals.ThisAddIn.Application, aCOMx)
        End Try

    End Sub

    ''' <summary>
    ''' Handles both kinds of selector node. A nicMaster node drags its master by Name and leaves
    ''' DragProduct as Nothing. A nicProduct node drags the product's MasterName and also sets
    ''' DragProduct, which is how the drop side can tell the two apart.
    ''' </summary>
    Private Sub nodeDrag()
        Dim selMst As nicMaster
        Dim selProd As nicProduct

        selMst = Nothing
        selProd = Nothing

        Try
            If Not Me._selNode Is Nothing Then
                '
                ' initialize global variables so when drag
                ' is dropped they know which master to drop
                ' and which product that master represents
                '
                theDrawing.DragSource = Nothing
                theDrawing.DragProduct = Nothing
                If Not Me._selNode Is Nothing Then
                    If TypeOf Me._selNode.Tag Is nicMaster Then
                        Dim selMaster As Visio.Master
                        selMst = CType(Me._selNode.Tag, nicMaster)
                        ' This uses the same case-insensitive open-or-open-docked check as
                        ' itemDrag, here keyed on the master's stencil.
                        If Not visioApplication.Documents.Cast(Of Visio.Document).Any(Function(d As Visio.Document) d.Name.ToUpper = selMst.StencilName.ToUpper) Then
                            visioApplication.Documents.OpenEx(selMst.StencilFullName, Visio.VisOpenSaveArgs.visOpenRO + Visio.VisOpenSaveArgs.visOpenDocked)
                        End If
                        selMaster = visioApplication.Documents(selMst.StencilName).Masters.ItemU(selMst.Name)
                        ' DragProduct stays Nothing here because a bare master carries no product.
                        theDrawing.DragSource = selMaster
                        Me.DoDragDrop(selMaster, DragDropEffects.Copy)

                    ElseIf TypeOf Me._selNode.Tag Is nicProduct Then
                        Dim selMaster As Visio.Master
                        selProd = CType(Me._selNode.Tag, nicProduct)
                        If Not visioApplication.Documents.Cast(Of Visio.Document).Any(Function(d As Visio.Document) d.Name.ToUpper = selProd.StencilName.ToUpper) Then
                            visioApplication.Documents.OpenEx(selProd.StencilFullName, Visio.VisOpenSaveArgs.visOpenRO + Visio.VisOpenSaveArgs.visOpenDocked)
                        End If
                        selMaster = visioApplication.Documents(selProd.StencilName).Masters.ItemU(selProd.MasterName)
                        theDrawing.DragSource = selMaster
                        theDrawing.DragProduct = selProd
                        Me.DoDragDrop(selMaster, DragDropEffects.Copy)
                    End If
                End If
            End If
        Catch anAppEx As ApplicationException
            LogException(anAppEx)
            DisplayException(Globals.ThisAddIn.Application, anAppEx)
        Catch aCOMx As COMException
            LogException(aCOMx)
            DisplayException(Globals.ThisAddIn.Application, aCOMx)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the URL from settings. With no product it is HomeURL plus the country. For a product
    ''' whose DefaultCountry is "UK" and PartNumber is "A100", it is ProductURL, "UK", RefURL and
    ''' "A100" joined in that order.
    ''' </summary>
    Private Sub WebPageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WebPageToolStripMenuItem.Click
        Dim selProd As nicProduct
        Dim theURL As String = My.Settings.HomeURL & My.Settings.DefaultCountry.ToString

        selProd = Nothing
        If Me.tvwSelector.SelectedNode Is Nothing Then
            MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        End If
        ' Category or master nodes keep the home-page URL, while product nodes switch to the
        ' product page.
        If TypeOf Me.tvwSelector.SelectedNode.Tag Is nicProduct Then
            selProd = CType(Me.tvwSelector.SelectedNode.Tag, nicProduct)
            theURL = My.Settings.ProductURL & My.Settings.DefaultCountry.ToString & My.Settings.RefURL & selProd.PartNumber.ToString
        End If
        Try
            ' Process.Start hands the URL to the shell's default handler. Any exception from the
            ' launch is caught and discarded.
            System.Diagnostics.Process.Start(theURL)
        Catch aExc As Exception
        End Try
    End Sub

    Private Sub RefreshToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshToolStripMenuItem1.Click
        ' This is the same tree sync as Load, but with True as the first argument.
        SyncTreeWithDrawing(True, False)
    End Sub

    ''' <summary>
    ''' Moves the active Visio window to the item a node stands for. A shape node is resolved to its
    ''' shape, scrolled to at 150% when zoom is set, and selected alone. A page node is shown fitted
    ''' to the window with nothing selected.
    ''' </summary>
    Private Sub selectShape(ByVal nod As TreeNode, ByVal zoom As Boolean)
        Dim shp As Visio.Shape
        Dim pge As Visio.Page
        Dim tag As String
        Dim wdw As Visio.Window
        Dim cellX As Visio.Cell
        Dim cellY As Visio.Cell
        Dim shpOffsetX As Visio.Cell
        Dim shpOffsetY As Visio.Cell
        Dim shiftX As Double
        Dim shiftY As Double
        Dim x As Double
        Dim y As Double
        Dim overlapWindow As Boolean
        Dim selectParam As Short
        Dim eventID As Integer

        Try

            ' Nodes queued in nodesForDeletion are ignored, so stale entries are not resolved
            ' against the drawing.
            If Me.nodesForDeletion.ContainsKey(nod) Then Exit Sub

            ' Because And evaluates both sides, isShapeNode runs even when Tag is Nothing.
            If (Not nod.Tag Is Nothing) And isShapeNode(nod) Then
                If TypeOf nod.Tag Is nicItem Then
                    Dim nicItm As nicItem = nod.Tag
                    ' A nicItem without a shape selects nothing.
                    If nicItm.Shape Is Nothing Then Exit Sub

                    shp = nicItm.Shape
                    pge = shp.ContainingPage

                Else
                    ' For other tags, the page comes from findPageContainingItem, falling back to
                    ' the active page, and it is activated if needed so the window shows it. The
                    ' Tag text with "*" in front is then looked up through Shapes.ItemU on that
                    ' page.
                    pge = findPageContainingItem(nod)
                    If pge Is Nothing Then
                        pge = visioApplication.ActivePage
                    End If
                    If Not (pge Is visioApplication.ActivePage) Then
                        activatePage(pge)
                    End If
                    tag = nod.Tag
                    shp = pge.Shapes.ItemU("*" & tag)
                End If
                wdw = visioApplication.ActiveWindow

                '
                ' check if this shape is in the same page as
                ' window
                '
                overlapWindow = Not (shp.Parent.GetType Is wdw.Page.GetType)

                ' The pin cells are read in internal units through ResultIU and serve as the
                ' scroll target in the simple case.
                shpOffsetX = shp.CellsSRC(Visio.VisSectionIndices.visSectionObject, Visio.VisRowIndices.visRowXFormOut, Visio.VisCellIndices.visXFormPinX)
                shpOffsetY = shp.CellsSRC(Visio.VisSectionIndices.visSectionObject, Visio.VisRowIndices.visRowXFormOut, Visio.VisCellIndices.visXFormPinY)

                If overlapWindow Then
                    cellX = shp.CellsSRC(Visio.VisSectionIndices.visSectionObject, Visio.VisRowIndices.visRowXFormOut, Visio.VisCellIndices.visXFormLocPinX)
                    cellY = shp.CellsSRC(Visio.VisSectionIndices.visSectionObject, Visio.VisRowIndices.visRowXFormOut, Visio.VisCellIndices.visXFormLocPinY)

                    ' XYToPage converts the pin values to page coordinates in x and y, and the
                    ' local pin is added back. For example, pin (2,3), page point (5,7) and LocPin
                    ' (0.5,0.25) give a shift of (3.5,4.25).
                    shp.XYToPage(shpOffsetX.ResultIU, shpOffsetY.ResultIU, x, y)
                    shiftX = x - shpOffsetX.ResultIU + cellX.ResultIU
                    shiftY = y - shpOffsetY.ResultIU + cellY.ResultIU
                Else
                    shiftX = shpOffsetX.ResultIU
                    shiftY = shpOffsetY.ResultIU
                End If

                If zoom Then
                    ' A zoom of 1.5 is 150%. The view is scrolled only when zoom is requested, so
                    ' the Explorer "Show" menu zooms while other callers can just select.
                    wdw.Zoom = 1.5
                    wdw.ScrollViewTo(shiftX, shiftY)
                End If

                If wdw.Selection.Count > 0 Then
                    wdw.DeselectAll()
                End If

                ' Shapes directly on the page are selected, while nested shapes need visSubSelect.
                ' visDeselectAll is OR'd in so the target ends up the only selected shape.
                If Not overlapWindow Then
                    selectParam = Visio.VisSelectArgs.visDeselectAll Or Visio.VisSelectArgs.visSelect
                Else
                    selectParam = Visio.VisSelectArgs.visDeselectAll Or Visio.VisSelectArgs.visSubSelect
                End If
                '
                ' select this shape
                '
                wdw.Select(shp, selectParam)
                If eventID Then visioApplication.EndUndoScope(eventID, True)
                Exit Sub
                '
            ElseIf TypeOf nod.Tag Is Visio.Page Then
                pge = CType(nod.Tag, Visio.Page)
                wdw = visioApplication.ActiveWindow
                wdw.Page = pge
                visioApplication.DoCmd(Visio.VisUICmds.visCmdViewFitInWindow)
                If wdw.Selection.Count > 0 Then
                    wdw.DeselectAll()
                End If


            End If

        Catch ex As Exception
            If eventID Then visioApplication.EndUndoScope(eventID, False)
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
            ' After logging and display, the exception is rethrown, so callers also see the
            ' failure.
            Throw ex
        End Try
    End Sub

    Private Sub ShowToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowToolStripMenuItem.Click
        If Me.tvwExplorer.SelectedNode Is Nothing Then
            MsgBox("Please select an item first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        End If
        ' The Explorer menu always asks for a zoom to the shape.
        selectShape(Me.tvwExplorer.SelectedNode, True)
    End Sub

    Private Sub GotoWebButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GotoWebButton.Click
        ' Unlike the WebPage menu, this launch is not wrapped in Try.
        System.Diagnostics.Process.Start(My.Settings.HomeURL & My.Settings.DefaultCountry.ToString)
    End Sub


    '---------------------------------- Options Page ---------------------------------

    Private Sub CountryCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CountryCombo.SelectedIndexChanged
        ' The setting is saved and SetCountry is called only when the text actually differs. Since
        ' the Validated handler uses the same check, whichever of the two fires first persists the
        ' change and the other does nothing.
        If Not (My.Settings.DefaultCountry = Me.CountryCombo.Text) Then
            My.Settings.DefaultCountry = Me.CountryCombo.Text
            My.Settings.Save()
            theDrawing.SetCountry()
        End If
    End Sub

    Private Sub CountryCombo_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CountryCombo.Validated
        If Not (My.Settings.DefaultCountry = Me.CountryCombo.Text) Then
            My.Settings.DefaultCountry = Me.CountryCombo.Text
            My.Settings.Save()
            theDrawing.SetCountry()
        End If
    End Sub

#Region "Count, select and options"

    ''' <summary>
    ''' Counts items on the active page that match the selected selector node. Masters match by Name
    ''' and only count shapes whose parent is the page, which excludes nested shapes. Products match
    ''' by PartNumber without that restriction. For example, three matches with quantities 2, 1 and
    ''' 5 show a count of 3 and a sum of 8.
    ''' </summary>
    Private Sub CountInPageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CountInPageToolStripMenuItem.Click
        Dim theStr As String = ""
        Dim selMaster As nicMaster = Nothing
        Dim selProd As nicProduct = Nothing
        Dim enuItems As IEnumerator(Of nicItem)
        Dim theUniqID As String
        Dim theCount As Integer = 0
        Dim theQty As Integer = 0
        Dim theItem As nicItem = Nothing
        Dim theType As String = ""

        enuItems = theDrawing.Items.GetEnumerator
        If Me.tvwSelector.SelectedNode Is Nothing Then
            MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        End If
        ' String tags mark non-product nodes, so the user is asked to choose a master or product
        ' instead.
        If TypeOf Me.tvwSelector.SelectedNode.Tag Is String Then
            MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        ElseIf TypeOf Me.tvwSelector.SelectedNode.Tag Is nicMaster Then

            selMaster = CType(Me.tvwSelector.SelectedNode.Tag, nicMaster)
            theStr = "Master : " & selMaster.FullDescription
            Do While enuItems.MoveNext
                theItem = enuItems.Current
                theUniqID = theItem.UniqueID
                ' AndAlso short-circuits, so NICMaster and Shape are only read for items on the
                ' active page.
                If theItem.Page Is visioApplication.ActivePage AndAlso theItem.NICMaster.Name = selMaster.Name AndAlso theItem.Shape.Parent Is theItem.Shape.ContainingPage Then
                    theCount += 1
                    theQty += theItem.Quantity
                End If
            Loop

        ElseIf TypeOf Me.tvwSelector.SelectedNode.Tag Is nicProduct Then
            selProd = CType(Me.tvwSelector.SelectedNode.Tag, nicProduct)
            theStr = "Product : " & selProd.FullDescription
            Do While enuItems.MoveNext
                theItem = enuItems.Current
                theUniqID = theItem.UniqueID
                If theItem.Page Is visioApplication.ActivePage AndAlso theItem.NICProduct.PartNumber = selProd.PartNumber Then
                    theCount += 1
                    theQty += theItem.Quantity
                End If
            Loop
        Else
            ' Any other tag type ends the command without a message.
            Exit Sub
        End If

        theStr = theStr & vbCrLf & "Page : " & visioApplication.ActivePage.Name
        theStr = theStr & vbCrLf & "Count of Shapes : " & theCount.ToString
        theStr = theStr & vbCrLf & "Sum of Quantity : " & theQty.ToString
        MsgBox(theStr, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)

    End Sub

    ''' <summary>
    ''' This counts the same way as CountInPage but across all of theDrawing.Items, with no page
    ''' filter. The header shows the active document's name.
    ''' </summary>
    Private Sub CountInDocumentToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CountInDocumentToolStripMenuItem.Click
        Dim theStr As String = ""
        Dim selMaster As nicMaster = Nothing
        Dim selProd As nicProduct = Nothing
        Dim enuItems As IEnumerator(Of nicItem)
        Dim theUniqID As String
        Dim theCount As Integer = 0
        Dim theQty As Integer = 0
        Dim theItem As nicItem = Nothing
        Dim theType As String = ""

        enuItems = theDrawing.Items.GetEnumerator
        If Me.tvwSelector.SelectedNode Is Nothing Then
            MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        End If
        If TypeOf Me.tvwSelector.SelectedNode.Tag Is String Then
            MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        ElseIf TypeOf Me.tvwSelector.SelectedNode.Tag Is nicMaster Then
            selMaster = CType(Me.tvwSelector.SelectedNode.Tag, nicMaster)
            theStr = "Master : " & selMaster.FullDescription
            Do While enuItems.MoveNext
                theItem = enuItems.Current
                theUniqID = theItem.UniqueID
                If theItem.NICMaster.Name = selMaster.Name AndAlso theItem.Shape.Parent Is theItem.Shape.ContainingPage Then
                    theCount += 1
                    theQty += theItem.Quantity
                End If
            Loop
        ElseIf TypeOf Me.tvwSelector.SelectedNode.Tag Is nicProduct Then
            selProd = CType(Me.tvwSelector.SelectedNode.Tag, nicProduct)
            theStr = "Product : " & selProd.FullDescription
            Do While enuItems.MoveNext
                theItem = enuItems.Current
                theUniqID = theItem.UniqueID
                If theItem.NICProduct.PartNumber = selProd.PartNumber Then
                    theCount += 1
                    theQty += theItem.Quantity
                End If
            Loop
        Else
            Exit Sub
        End If

        theStr = theStr & vbCrLf & "Document : " & visioApplication.ActiveDocument.Name
        theStr = theStr & vbCrLf & "Count of Shapes : " & theCount.ToString
        theStr = theStr & vbCrLf & "Sum of Quantity : " & theQty.ToString
        MsgBox(theStr, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)

    End Sub

    ''' <summary>
    ''' Selects the matching shapes on the active page, using the same filters as CountInPage.
    ''' </summary>
    Private Sub SelectInPageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectInPageToolStripMenuItem.Click
        Dim theStr As String = ""
        Dim selMaster As nicMaster = Nothing
        Dim selProd As nicProduct = Nothing
        Dim enuItems As IEnumerator(Of nicItem)
        Dim theUniqID As String
        Dim theCount As Integer = 0
        Dim theQty As Integer = 0
        Dim theItem As nicItem = Nothing
        Dim theType As String = ""

        enuItems = theDrawing.Items.GetEnumerator
        ' The current selection is cleared first, because each visSelect call below adds to the
        ' selection instead of replacing it.
        If visioApplication.ActiveWindow.Selection.Count > 0 Then visioApplication.ActiveWindow.DeselectAll()
        If Me.tvwSelector.SelectedNode Is Nothing Then
            MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        End If
        If TypeOf Me.tvwSelector.SelectedNode.Tag Is String Then
            MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
            Exit Sub
        ElseIf TypeOf Me.tvwSelector.SelectedNode.Tag Is nicMaster Then
            selMaster = CType(Me.tvwSelector.SelectedNode.Tag, nicMaster)
            theStr = "Master : " & selMaster.FullDescription

            Do While enuItems.MoveNext
                theItem = enuItems.Current
                theUniqID = theItem.UniqueID
                If theItem.Page Is visioApplication.ActivePage AndAlso theItem.NICMaster.Name = selMaster.Name AndAlso theItem.Shape.Parent Is theItem.Shape.ContainingPage Then
                    theCount += 1
                    theQty += theItem.Quantity
                    visioApplication.ActiveWindow.Select(theItem.Shape, Visio.VisSelectArgs.visSelect)
                End If
            Loop

        ElseIf TypeOf Me.tvwSelector.SelectedNode.Tag Is nicProduct Then
            selProd = CType(Me.tvwSelector.SelectedNode.Tag, nicProduct)
            theStr = "Product : " & selProd.FullDescription
            Do While enuItems.MoveNext
                theItem = enuItems.Current
                theUniqID = theItem.UniqueID
                If theItem.Page Is visioApplication.ActivePage AndAlso theItem.NICProduct.PartNumber = selProd.PartNumber Then
                    theCount += 1
                    theQty += theItem.Quantity
                    ' Every matching product item is counted, but only shapes whose parent is the
                    ' page are selected.
                    If theItem.Shape.Parent Is theItem.Shape.ContainingPage Then
                        visioApplication.ActiveWindow.Select(theItem.Shape, Visio.VisSelectArgs.visSelect)
                    End If
                End If
            Loop
        Else
            Exit Sub
        End If

        theStr = theStr & vbCrLf & "Page : " & visioApplication.ActivePage.Name
        theStr = theStr & vbCrLf & "Count of Shapes : " & theCount.ToString
        theStr = theStr & vbCrLf & "Sum of Quantity : " & theQty.ToString

    End Sub

    ''' <summary>
    ''' Counts nodes tagged nicProduct up to three levels below the selected selector node. Deeper
    ''' levels are not visited, and a product node's own children are not searched.
    ''' </summary>
    Private Sub InExplorerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InExplorerToolStripMenuItem.Click
        Dim pdtcount As Integer = 0
        Try

            If Me.tvwSelector.SelectedNode Is Nothing Then
                MsgBox("Please select a product first", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
                ' Exit Try jumps past the Catch to the MessageBox, so with no selection the prompt
                ' is followed by a count of 0.
                Exit Try
            End If
            For Each daNode As TreeNode In Me.tvwSelector.SelectedNode.Nodes
                If TypeOf (daNode.Tag) Is nicProduct Then
                    pdtcount += 1
                Else
                    For Each nodItm As TreeNode In daNode.Nodes
                        If TypeOf (nodItm.Tag) Is nicProduct Then
                            pdtcount += 1
                        Else
                            For Each nodIT As TreeNode In nodItm.Nodes
                                If TypeOf (nodIT.Tag) Is nicProduct Then
                                    pdtcount += 1
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Catch aExc As Exception
        End Try
        ' Any exception while walking the nodes is discarded, and the count reached so far is
        ' shown.
        MessageBox.Show(pdtcount.ToString, "Products", MessageBoxButtons.OK)
    End Sub

    ''' <summary>
    ''' When the Options tab gets focus, the combo is brought back to the saved country if the two
    ''' differ, and theDrawing is updated to match.
    ''' </summary>
    Private Sub tpgOptions_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tpgOptions.GotFocus
        If Not (My.Settings.DefaultCountry = Me.CountryCombo.Text) Then
            Me.CountryCombo.Text = My.Settings.DefaultCountry
            theDrawing.SetCountry()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Only the combo is updated here. If setting Text raises SelectedIndexChanged, that handler
    ''' finds the text equal to the setting and does not save or call SetCountry again.
    ''' </summary>
    Private Sub theDrawing_CountryChanged() Handles theDrawing.CountryChanged
        If Not (My.Settings.DefaultCountry = Me.CountryCombo.Text) Then
            Me.CountryCombo.Text = My.Settings.DefaultCountry
        End If
    End Sub

    Private Sub pcbPoduct_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pcbPoduct.Click

    End Sub

    ''' <summary>
    ''' A left press on the picture box starts the drag at once through itemDrag, and other buttons
    ''' are ignored.
    ''' </summary>
    Private Sub pcbPoduct_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pcbPoduct.MouseDown
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                itemDrag()
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' The first selected list item's Tag text is the shape's unique ID. The explorer is re-pointed
    ''' only when its selected node is missing, is not string-tagged, or holds a different ID, which
    ''' skips the findShapeNode search when it already shows that shape.
    ''' </summary>
    Private Sub ListViewSelection_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewSelection.SelectedIndexChanged
        Try
            If Me.ListViewSelection.SelectedItems.Count = 0 Then Exit Sub
            Dim shpUniq As String = Me.ListViewSelection.SelectedItems(0).Tag.ToString
            If Not (Me.tvwExplorer.SelectedNode Is Nothing) Then
                If TypeOf Me.tvwExplorer.SelectedNode.Tag Is String Then
                    If Me.tvwExplorer.SelectedNode.Tag.ToString <> shpUniq Then
                        Me.tvwExplorer.SelectedNode = findShapeNode(shpUniq, Me.tvwExplorer)
                    End If
                Else
                    Me.tvwExplorer.SelectedNode = findShapeNode(shpUniq, Me.tvwExplorer)
                End If
            Else
                Me.tvwExplorer.SelectedNode = findShapeNode(shpUniq, Me.tvwExplorer)
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

End Class
