' Keeps one Visio drawing in step with the add-in's shared product catalogue and a docked explorer
' panel. VisEventProc receives the document events registered in AddAdviseEvents and routes them
' to handlers that update Items, notify the panel, or queue work in GUID-keyed dictionaries for
' HandleNonePending to process later. A counter and ExcludeEvents mark stretches where the
' add-in's own edits should not be handled as user edits. The rest of the class places and moves
' snap-in shapes along a target shape's connection rows: row-reading helpers find the start row,
' direction and free rows, isValidPoint, ignorePoint and isPointCovered decide which rows are
' usable, and connectPoint or movePoint do the gluing. Dispose removes the event registrations,
' disposes the panel and releases the COM references.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Visible to COM because AddAdviseEvents passes this object to Visio as the sink of every
''' AddAdvise call, and Visio reaches VisEventProc through that COM interface.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class nicDrawing
    Implements Microsoft.Office.Interop.Visio.IVisEventProc, IDisposable

    ''' <summary>
    ''' Set by MoveShape around its moveItems call and tested before it, so a MoveShape call that
    ''' arrives while the flag is set skips the move instead of starting a second one on the same
    ''' selection.
    ''' </summary>
    Dim isMoving As Boolean = False
    ''' <summary>
    ''' Friend, so other code in the assembly can set the drag state before a drop.
    ''' handleShapeAddedEvent reads DragProduct to stamp the dropped shape's Prop.PartNumber, then
    ''' resets both fields to Nothing.
    ''' </summary>
    Friend DragSource As Object
    Friend DragProduct As MineRo.nicProduct

    ''' <summary>
    ''' Raised by SetCountry right after it writes User.Country into the document sheet.
    ''' </summary>
    Public Event CountryChanged()

    ''' <summary>
    ''' Set once in the constructor; Dispose releases the COM wrappers and sets both fields to
    ''' Nothing.
    ''' </summary>
    Private visioApplication As Visio.Application = Nothing
    Private visioDocument As Visio.Document = Nothing

    ''' <summary>
    ''' The explorer panel, Nothing until OpenAnchorBar runs. Handlers that forward to it test for
    ''' Nothing first, and several skip their work entirely while no panel exists.
    ''' </summary>
    Private theAnchorBar As nicAnchorBar
    ''' <summary>
    ''' The Visio window returned by ShowAnchorBar; ToggleExplorerWindow flips its Visible flag
    ''' rather than closing it.
    ''' </summary>
    Private theAnchorWindow As Visio.Window = Nothing

    ''' <summary>
    ''' Format string applied to coordinates before they are compared, which rounds them to one
    ''' decimal place: 1.24 and 1.18 both format as 1.2 and compare equal, while 1.26 formats as
    ''' 1.3.
    ''' </summary>
    Private _places As String = "0.0"

    ''' <summary>
    ''' This property and the List properties below read straight through to
    ''' Globals.ThisAddIn.Products. The catalogue state therefore lives in the add-in object and is
    ''' shared by every nicDrawing, not held here.
    ''' </summary>
    Public ReadOnly Property Products() As Collections.ObjectModel.Collection(Of MineRo.nicProduct)
        Get
            Return Globals.ThisAddIn.Products.Products
        End Get
    End Property


    Public Property ListOfSubProducts As Generic.SortedList(Of String, MineRo.nicProduct)
        Get
            Return Globals.ThisAddIn.Products.ListOfSubProducts
        End Get
        Set(value As Generic.SortedList(Of String, MineRo.nicProduct))
            ' The setter replaces the catalogue's own list, so every drawing that reads
            ' ListOfSubProducts sees the change.
            Globals.ThisAddIn.Products.ListOfSubProducts = value
        End Set
    End Property

    Public ReadOnly Property ListOfProducts As Generic.SortedList(Of String, MineRo.nicProduct)
        Get
            Return Globals.ThisAddIn.Products.ListOfProducts
        End Get
    End Property

    Public ReadOnly Property ListOfProductLines As Generic.SortedList(Of String, Generic.List(Of MineRo.nicProduct))
        Get
            Return Globals.ThisAddIn.Products.ListOfProductLines
        End Get
    End Property

    Public ReadOnly Property ListOfRanges As Generic.SortedList(Of String, Generic.List(Of MineRo.nicProduct))
        Get
            Return Globals.ThisAddIn.Products.ListOfRanges
        End Get
    End Property

    Public ReadOnly Property ListOfMasters As Generic.SortedList(Of String, MineRo.nicMaster)
        Get
            Return Globals.ThisAddIn.Products.ListOfMasters
        End Get
    End Property

    Public ReadOnly Property ListOfStencils As Generic.SortedList(Of String, Generic.SortedList(Of String, MineRo.nicMaster))
        Get
            Return Globals.ThisAddIn.Products.ListOfStencils
        End Get
    End Property

    ''' <summary>
    ''' Product items found on this drawing's pages. addItem and CollectItems fill it, and both
    ''' refuse a second entry with the same UniqueID. The formula handlers look shapes up here
    ''' before queuing them for update.
    ''' </summary>
    Public Property Items As Collections.ObjectModel.Collection(Of MineRo.nicItem)
    ''' <summary>
    ''' Keyed by shape GUID. handleShapeAddedEvent consults it before forwarding sub-shapes to the
    ''' panel, and handleShapeDeleted removes the deleted shape's key.
    ''' </summary>
    Private itemsList As Generic.SortedList(Of String, MineRo.nicItem) = New Generic.SortedList(Of String, MineRo.nicItem)

    'Prefix - Slot type (left or right) - Row format
    Public ReadOnly Property ListOfPrefixes As Generic.SortedList(Of String, Generic.SortedList(Of String, MineRo.nicProduct))
        Get
            Return Globals.ThisAddIn.Products.ListOfPrefixes
        End Get
    End Property

    ''' <summary>
    ''' Nesting counter for suppressed document events. While it is above zero, VisEventProc,
    ''' HandleBeforeSelectionDelete, HandleSelectionChanged and HandleBeforeWindowSelDelete return
    ''' without acting. Two nested Begin calls need two End calls before events are handled again.
    ''' </summary>
    Private excludingDocumentEvents As Int32
    ''' <summary>
    ''' Opens one suppression range by raising the counter; it needs a matching
    ''' EndEventExcludeRange.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub BeginEventExcludeRange()
        excludingDocumentEvents += 1
    End Sub

    <CLSCompliant(False)> _
    Public Sub EndEventExcludeRange()
        ' The floor at zero stops an unmatched end from making the counter negative. Without it,
        ' End, End, Begin on a fresh drawing would leave the counter at 0 instead of 1, and the
        ' range that Begin opened would suppress nothing.
        If excludingDocumentEvents > 0 Then
            excludingDocumentEvents -= 1
        End If
    End Sub

    ''' <summary>
    ''' Re-entrancy guards for the four display cells that VisEventProc copies across the selection.
    ''' If writing a copied formula raises another formula-changed event, that cell's flag is
    ''' already set, so the nested call skips the copy loop.
    ''' </summary>
    Private isChangingHideText As Boolean = False
    Private isChangingHideAssetData As Boolean = False
    Private isChangingDisplayPartNumber As Boolean = False
    Private isChangingDisplayAssetNumber As Boolean = False

    ''' <summary>
    ''' Registration objects returned by AddAdvise. AddAdviseEvents creates only those still
    ''' Nothing, so calling it twice does not register twice. unAdviseEvents deletes and clears them
    ''' so they can be registered again.
    ''' </summary>
    Private masterAddedEvent As Visio.Event
    Private connectionsAddedEvent As Visio.Event
    Private connectionsDeletedEvent As Visio.Event
    Private pageAddedEvent As Visio.Event
    Private pageDeletedEvent As Visio.Event
    Private pageChangedEvent As Visio.Event
    Private shapeAddedEvent As Visio.Event
    Private selectionDeletedEvent As Visio.Event
    Private BeforeShapeTextEditEvent As Visio.Event
    Private textChangedEvent As Visio.Event
    Private formulaChangedEvent As Visio.Event
    Private docSavedEvent As Visio.Event
    Private docSavedAsEvent As Visio.Event

    Private Const errorVisioInvalidSheetIdentifier As Int32 = -2032465756
    ''' <summary>
    ''' Shapes about to be deleted, mapped from GUID to containing page ID.
    ''' HandleBeforeSelectionDelete records them before Visio removes them. handleConnectionDeleted
    ''' consults the map so it does not look up a parent from the same deletion, and
    ''' HandleNonePending clears it.
    ''' </summary>
    Private shapesToDelete As New Generic.Dictionary(Of String, Int32)
    Private shapesToReorder As New Generic.Dictionary(Of String, Int32)
    ''' <summary>
    ''' Shapes whose part number or quantity changed, mapped from GUID to containing page ID.
    ''' Because it is a dictionary, a shape edited several times is queued once.
    ''' handleShapesToUpdate later finds each shape through its page ID, forwards it to the panel
    ''' and empties the dictionary.
    ''' </summary>
    Private shapesToUpdate As New Generic.Dictionary(Of String, Int32)

    Private isUpdatingDataGraphic As Boolean = False
    Private isNewLayout As Boolean = False
    Private colPagesToLayout As New Collection

    ''' <summary>
    ''' Stores the document and application first, because SetCountry writes to the document sheet
    ''' and AddAdviseEvents registers on the document's event list. Events are registered whether or
    ''' not the user accepts the prompt; handlers that need the panel return early while it is
    ''' Nothing. The prompt is modal, so construction blocks until the user answers.
    ''' </summary>
    Public Sub New(ByVal vsoDocument As Visio.Document)

        Me.IsClosing = False

        visioDocument = vsoDocument

        visioApplication = vsoDocument.Application

        ' Items is created before the event registrations, so an event arriving right after
        ' AddAdviseEvents finds a collection rather than Nothing.
        Me.Items = New Collections.ObjectModel.Collection(Of MineRo.nicItem)


        SetCountry()

        AddAdviseEvents()

        ' OpenAnchorBar runs only on a Yes answer. Otherwise the panel stays Nothing until
        ' ToggleExplorerWindow opens it.
        If CheckCollect() Then
            OpenAnchorBar()
        End If

    End Sub

    ''' <summary>
    ''' Asks whether to open the explorer panel and returns True only for Yes. The prompt gains a
    ''' second line when the shared catalogue lists fewer than 7 stencils: with 5 stencils the
    ''' warning appears, with 7 or more it does not.
    ''' </summary>
    Private Function CheckCollect() As Boolean
        Dim message As String = "Do you want to open the MineRo Explorer window?"

        If Globals.ThisAddIn.Products.ListOfStencils.Count < 7 Then
            message &= ControlChars.CrLf & "Some functionality may be impaired if the MineRo Explorer window is not opened."

        End If

        Dim result = MessageBox.Show(message, My.Resources.AppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = Windows.Forms.DialogResult.Yes Then
            Return True
        End If

        Return False

    End Function

    <CLSCompliant(False)> _
    Public Function AnchorBar() As nicAnchorBar
        Return theAnchorBar
    End Function

    <CLSCompliant(False)> _
    Public Function Document() As Visio.Document
        Return visioDocument
    End Function

    ''' <summary>
    ''' Tears down the thirteen registrations made by AddAdviseEvents. Each block disables its event
    ''' so Visio stops delivering it, deletes the registration, releases the COM wrapper, and sets
    ''' the field to Nothing so AddAdviseEvents will create it again. One Try covers all thirteen
    ''' blocks, so an exception in one block leaves the fields after it untouched.
    ''' </summary>
    Private Sub unAdviseEvents()

        Try


            If (Me.masterAddedEvent IsNot Nothing) Then
                Me.masterAddedEvent.Enabled = 0
                Me.masterAddedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.masterAddedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.masterAddedEvent)
                Me.masterAddedEvent = Nothing
            End If

            If (Me.connectionsAddedEvent IsNot Nothing) Then
                Me.connectionsAddedEvent.Enabled = 0
                Me.connectionsAddedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.connectionsAddedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.connectionsAddedEvent)
                Me.connectionsAddedEvent = Nothing
            End If

            If (Me.connectionsDeletedEvent IsNot Nothing) Then
                Me.connectionsDeletedEvent.Enabled = 0
                Me.connectionsDeletedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.connectionsDeletedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.connectionsDeletedEvent)
                Me.connectionsDeletedEvent = Nothing
            End If

            If (Me.shapeAddedEvent IsNot Nothing) Then
                Me.shapeAddedEvent.Enabled = 0
                Me.shapeAddedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.shapeAddedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.shapeAddedEvent)
                Me.shapeAddedEvent = Nothing
            End If

            If (Me.selectionDeletedEvent IsNot Nothing) Then
                Me.selectionDeletedEvent.Enabled = 0
                Me.selectionDeletedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.selectionDeletedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.selectionDeletedEvent)
                Me.selectionDeletedEvent = Nothing
            End If

            If (Me.pageAddedEvent IsNot Nothing) Then
                Me.pageAddedEvent.Enabled = 0
                Me.pageAddedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.pageAddedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.pageAddedEvent)
                Me.pageAddedEvent = Nothing
            End If

            If (Me.pageDeletedEvent IsNot Nothing) Then
                Me.pageDeletedEvent.Enabled = 0
                Me.pageDeletedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.pageDeletedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.pageDeletedEvent)
                Me.pageDeletedEvent = Nothing
            End If

            If (Me.pageChangedEvent IsNot Nothing) Then
                Me.pageChangedEvent.Enabled = 0
                Me.pageChangedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.pageChangedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.pageChangedEvent)
                Me.pageChangedEvent = Nothing
            End If

            If (Me.BeforeShapeTextEditEvent IsNot Nothing) Then
                Me.BeforeShapeTextEditEvent.Enabled = 0
                Me.BeforeShapeTextEditEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.BeforeShapeTextEditEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.BeforeShapeTextEditEvent)
                Me.BeforeShapeTextEditEvent = Nothing
            End If

            If (Me.textChangedEvent IsNot Nothing) Then
                Me.textChangedEvent.Enabled = 0
                Me.textChangedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.textChangedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.textChangedEvent)
                Me.textChangedEvent = Nothing
            End If

            If (Me.formulaChangedEvent IsNot Nothing) Then
                Me.formulaChangedEvent.Enabled = 0
                Me.formulaChangedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.formulaChangedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.formulaChangedEvent)
                Me.formulaChangedEvent = Nothing
            End If

            If (Me.docSavedEvent IsNot Nothing) Then
                Me.docSavedEvent.Enabled = 0
                Me.docSavedEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.docSavedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.docSavedEvent)
                Me.docSavedEvent = Nothing
            End If

            If (Me.docSavedAsEvent IsNot Nothing) Then
                Me.docSavedAsEvent.Enabled = 0
                Me.docSavedAsEvent.Delete()
                If System.Runtime.InteropServices.Marshal.IsComObject(Me.docSavedAsEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.docSavedAsEvent)
                Me.docSavedAsEvent = Nothing
            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Queues a marker event carrying this document's ID and a command digit: 5 when exclude is
    ''' True, 6 when it is False. Nothing is suppressed directly here. Visio delivers the marker
    ''' later, so the effect depends on the code that receives marker events, and
    ''' excludingDocumentEvents is not touched.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub ExcludeEvents(ByVal exclude As Boolean)

        Try

            Dim strCommand As String

            If exclude Then
                strCommand = "5"

            Else
                strCommand = "6"

            End If

            ' The text is the /doc= prefix with the document ID, then the fixed solution tag, then
            ' /cmd= with the chosen digit. For document ID 3 and exclude True it ends in /cmd=5.
            Me.visioApplication.QueueMarkerEvent("/doc=" & Me.visioDocument.ID & "/solution=NortavelIC /cmd=" & strCommand)

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Single entry point for the document events registered in AddAdviseEvents. It ignores events
    ''' during undo or redo and while the exclusion counter is above zero, then dispatches on the
    ''' event code. pSubjectObj is cast to the Master, Page, Shape, Cell, Connects or Selection that
    ''' the code delivers. Only ApplicationException and COMException are caught, so other exception
    ''' types propagate to Visio. Every path returns Nothing.
    ''' </summary>
    Public Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object Implements Visio.IVisEventProc.VisEventProc


        Try

            ' Undo and redo replay changes Visio already recorded. Handling them again would queue
            ' updates and panel changes for shapes that Visio itself is restoring.
            If Me.visioApplication.IsUndoingOrRedoing Then
                Return Nothing
            End If

            If Me.excludingDocumentEvents > 0 Then
                Return Nothing
            End If

            Select Case nEventCode

                ' Master additions are acted on only while the panel exists.
                Case -32760 ' visEvtAdd + visEvtMaster

                    If theAnchorBar Is Nothing Then
                        Return Nothing
                    End If

                    Dim theMaster As Visio.Master = pSubjectObj

                    handleMasterAddedEvent(theMaster)

                ' Both listed codes tell the panel that the document name may have changed;
                ' without a panel nothing happens.
                Case -32765, Visio.VisEventCodes.visEvtCodeDocSaveAs

                    If theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    theAnchorBar.HandleDocumentNameChanged(Me.visioDocument)

                ' The border master is dropped on a new foreground page before the panel test, so
                ' this happens with or without a panel. The drop adds a shape, which can in turn
                ' reach the shape-added case below.
                Case -32752 ' visEvtAdd + visEvtPage

                    'Add the border to a new foreground page
                    Dim newPage As Visio.Page = pSubjectObj
                    If newPage.Type = Visio.VisPageTypes.visTypeForeground Then
                        newPage.Drop(visioDocument.Masters("Nortavel Border"), 0, 0)
                    End If

                    ' Leaves for markup pages and for drawings without a panel. And does not
                    ' short-circuit, so newPage.Type is read even when theAnchorBar is Nothing;
                    ' this is harmless because newPage is already in hand.
                    If Not (theAnchorBar IsNot Nothing And newPage.Type <> Visio.VisPageTypes.visTypeMarkup) Then
                        Exit Select
                    End If

                    If theAnchorBar IsNot Nothing Then
                        theAnchorBar.HandlePageAdded(newPage)
                    End If

                ' A modified page is passed to the panel as a possible name change.
                Case Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtPage

                    Dim thePage As Visio.Page = pSubjectObj

                    If theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    theAnchorBar.HandlePageNameChanged(thePage)

                Case Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtPage

                    Dim thePage As Visio.Page = pSubjectObj

                    If theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    theAnchorBar.HandlePageDeleted(thePage)

                Case Visio.VisEventCodes.visEvtCodeShapeBeforeTextEdit

                    If theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    Dim theShape As Visio.Shape = pSubjectObj

                    If Not IsNicShape(theShape) Then
                        Exit Select
                    End If

                    If theShape.Text.ToString = theShape.Characters.Text.ToString Then

                    End If

                Case Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtText

                    If theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    Dim theShape As Visio.Shape = pSubjectObj

                    If Not (theAnchorBar IsNot Nothing And IsNicShape(theShape)) Then
                        Exit Select
                    End If

                    If theShape.Text.ToString = theShape.Characters.Text.ToString Then

                    End If

                ' Cell changes are considered only for shapes that pass IsNicShape, and only while
                ' the panel exists.
                Case Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtFormula

                    If theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    Dim cellChanged As Visio.Cell = pSubjectObj

                    If Not IsNicShape(cellChanged.Shape) Then
                        Exit Select
                    End If


                    ' Dispatches on the changed cell's name. The four display cells are mirrored
                    ' onto the other shapes in the active window's selection. The Prop cells
                    ' either queue the shape for a later panel update or treat a quantity change
                    ' as an add or a delete.
                    Select Case cellChanged.Name

                        ' Example: with shapes A, B and C selected, setting A's
                        ' User.DisplayAssetNumber writes A's formula into B and C. A itself is
                        ' skipped by the IsNot test, and shapes without the cell are left alone.
                        Case "User.DisplayAssetNumber"
                            If Not isChangingDisplayAssetNumber Then

                                isChangingDisplayAssetNumber = True
                                ' The copy targets the active window's selection rather than the
                                ' page, so shapes outside that selection keep their own values.
                                For Each shape As Visio.Shape In cellChanged.Application.ActiveWindow.Selection
                                    If shape.CellExistsU("User.DisplayAssetNumber", Visio.VisExistsFlags.visExistsAnywhere) Then
                                        If shape IsNot cellChanged.Shape Then
                                            shape.Cells("User.DisplayAssetNumber").FormulaU = cellChanged.Shape.Cells("User.DisplayAssetNumber").FormulaU
                                        End If

                                    End If
                                Next
                                isChangingDisplayAssetNumber = False
                            End If

                        Case "User.DisplayPartNumber"

                            If Not isChangingDisplayPartNumber Then
                                isChangingDisplayPartNumber = True

                                For Each shape As Visio.Shape In cellChanged.Application.ActiveWindow.Selection
                                    If shape.CellExistsU("User.DisplayPartNumber", Visio.VisExistsFlags.visExistsAnywhere) Then
                                        If shape IsNot cellChanged.Shape Then
                                            shape.Cells("User.DisplayPartNumber").FormulaU = cellChanged.Shape.Cells("User.DisplayPartNumber").FormulaU
                                        End If

                                    End If
                                Next
                                isChangingDisplayPartNumber = False
                            End If

                        Case "User.HideAssetData"

                            If Not isChangingHideAssetData Then
                                isChangingHideAssetData = True

                                For Each shape As Visio.Shape In cellChanged.Application.ActiveWindow.Selection
                                    If shape.CellExistsU("User.HideAssetData", Visio.VisExistsFlags.visExistsAnywhere) Then
                                        If shape IsNot cellChanged.Shape Then
                                            shape.Cells("User.HideAssetData").FormulaU = cellChanged.Shape.Cells("User.HideAssetData").FormulaU
                                        End If
                                    End If
                                Next
                                isChangingHideAssetData = False
                            End If


                        Case "User.HideText"

                            If Not isChangingHideText Then
                                isChangingHideText = True

                                For Each shape As Visio.Shape In cellChanged.Application.ActiveWindow.Selection
                                    If shape.CellExistsU("User.HideText", Visio.VisExistsFlags.visExistsAnywhere) Then
                                        If shape IsNot cellChanged.Shape Then
                                            shape.Cells("User.HideText").FormulaU = cellChanged.Shape.Cells("User.HideText").FormulaU
                                        End If

                                    End If
                                Next
                                isChangingHideText = False
                            End If


                        ' The part-number change is queued only for shapes already in Items.
                        ' visGetOrMakeGUID gives the shape a GUID if it had none, so the key is
                        ' stable. The panel is also told immediately, and handleShapesToUpdate
                        ' repeats the notification when HandleNonePending runs.
                        Case "Prop.PartNumber"

                            Dim shapeId As String = cellChanged.Shape.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)

                            If Items.Any(Function(o) o.UniqueID.Equals(shapeId)) Then
                                If Not shapesToUpdate.ContainsKey(shapeId) Then
                                    shapesToUpdate.Add(shapeId, cellChanged.Shape.ContainingPageID)
                                End If
                            End If

                            If Me.theAnchorBar IsNot Nothing Then
                                theAnchorBar.HandleItemNameChanged(cellChanged.Shape)
                            End If

                        Case "Prop.Quantity"

                            ' A quantity of zero is handled as a deletion and any other value as
                            ' an addition: 3 to 0 removes the shape from the panel, and 0 to 2
                            ' brings it back. addItem refuses a second entry with the same
                            ' UniqueID, so re-adding a tracked shape does not duplicate it.
                            If cellChanged.ResultIU = 0 Then
                                handleShapeDeleted(cellChanged.Shape)
                            Else

                                handleShapeAddedEvent(cellChanged.Shape)

                                ' The shape is queued after handleShapeAddedEvent, so a shape that
                                ' call has just added to Items is queued too.
                                Dim shapeId As String = cellChanged.Shape.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)

                                If Me.Items.Any(Function(o) o.UniqueID.Equals(shapeId)) Then
                                    If Not shapesToUpdate.ContainsKey(shapeId) Then
                                        shapesToUpdate.Add(shapeId, cellChanged.Shape.ContainingPageID)
                                    End If
                                End If
                            End If

                        Case "Prop.SubQuantity"

                            ' The same zero-or-not rule is applied to each direct sub-shape that
                            ' has a Prop.Quantity cell; deeper descendants are not visited.
                            For Each item As Visio.Shape In cellChanged.Shape.Shapes

                                If item.CellExistsU("Prop.Quantity", Visio.VisExistsFlags.visExistsAnywhere) Then

                                    If item.Cells("Prop.Quantity").ResultIU = 0 Then
                                        handleShapeDeleted(item)

                                    Else
                                        handleShapeAddedEvent(item)

                                    End If

                                End If

                            Next


                        Case "Prop.SubPartNumber"

                            ' Direct sub-shapes that pass IsNicShape and are tracked in Items are
                            ' queued for update. Unlike the Prop.PartNumber case, the panel is not
                            ' told until HandleNonePending runs.
                            For Each item As Visio.Shape In cellChanged.Shape.Shapes
                                If IsNicShape(item) Then

                                    Dim shapeId As String = item.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)

                                    If Me.Items.Any(Function(o) o.UniqueID.Equals(shapeId)) Then

                                        If Not Me.shapesToUpdate.ContainsKey(shapeId) Then
                                            Me.shapesToUpdate.Add(shapeId, item.ContainingPageID)
                                        End If

                                    End If
                                End If

                            Next

                    End Select

                ' New connections are ignored on markup pages, and also when the connecting sheet
                ' cannot be read, which checkFromSheetIsValid reports as False.
                Case -32512 ' visEvtAdd + visEvtConnect

                    If Me.theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    Dim connectsSubject As Visio.Connects = pSubjectObj

                    If connectsSubject.FromSheet.ContainingPage.Type <> Visio.VisPageTypes.visTypeMarkup And checkFromSheetIsValid(connectsSubject) Then
                        handleConnectionAdded(connectsSubject)
                    End If

                Case Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtConnect

                    If Me.theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    Dim connectsSubject As Visio.Connects = pSubjectObj
                    ' Connections removed on markup pages are skipped.
                    If connectsSubject.FromSheet.ContainingPage.Type = Visio.VisPageTypes.visTypeMarkup Then
                        Exit Select
                    End If
                    handleConnectionDeleted(connectsSubject)

                ' Shapes added to markup pages are ignored. Other shapes go through
                ' handleShapeAddedEvent, which also handles their direct sub-shapes.
                Case -32704 ' visEvtAdd + visEvtShape

                    If Me.theAnchorBar Is Nothing Then
                        Exit Select
                    End If

                    Dim theShape As Visio.Shape = pSubjectObj

                    If theShape.ContainingPage.Type = Visio.VisPageTypes.visTypeMarkup Then
                        Exit Select
                    End If

                    handleShapeAddedEvent(theShape)

                ' The selection is recorded before deletion whether or not a panel exists.
                ' HandleBeforeSelectionDelete repeats the exclusion-counter test, which matters
                ' when it is called from outside this method.
                Case Visio.VisEventCodes.visEvtCodeBefSelDel

                    Dim selectionSubject As Visio.Selection = pSubjectObj

                    If selectionSubject.ContainingPage.Type <> Visio.VisPageTypes.visTypeMarkup Then
                        HandleBeforeSelectionDelete(selectionSubject)
                    End If


            End Select

        Catch ex As ApplicationException
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        Catch ex As System.Runtime.InteropServices.COMException
            ' A copy that failed leaves its display flag free for the next change.
            isChangingDisplayAssetNumber = False
            isChangingDisplayPartNumber = False
            isChangingHideAssetData = False
            isChangingHideText = False
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)


        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Registers this object on the document's event list for the thirteen codes VisEventProc
    ''' handles; the numeric codes match the sums noted beside the corresponding Case lines. A
    ''' registration is made only when its field is Nothing, so ToggleExplorerWindow can call this
    ''' again without creating duplicates. An exception stops the remaining registrations and is
    ''' logged and shown.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub AddAdviseEvents()

        Try

            ' Registering on the document's EventList limits delivery to events raised by this
            ' drawing's document.
            Dim eventList As Visio.EventList = Me.visioDocument.EventList


            If masterAddedEvent Is Nothing Then masterAddedEvent = eventList.AddAdvise(-32760, Me, "", "")
            If connectionsAddedEvent Is Nothing Then connectionsAddedEvent = eventList.AddAdvise(-32512, Me, "", "")
            If connectionsDeletedEvent Is Nothing Then connectionsDeletedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtConnect, Me, "", "")
            If shapeAddedEvent Is Nothing Then shapeAddedEvent = eventList.AddAdvise(-32704, Me, "", "")
            If selectionDeletedEvent Is Nothing Then selectionDeletedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeBefSelDel, Me, "", "")
            If pageAddedEvent Is Nothing Then pageAddedEvent = eventList.AddAdvise(-32752, Me, "", "")
            If pageDeletedEvent Is Nothing Then pageDeletedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtPage, Me, "", "")
            If pageChangedEvent Is Nothing Then pageChangedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtPage, Me, "", "")
            If BeforeShapeTextEditEvent Is Nothing Then BeforeShapeTextEditEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeShapeBeforeTextEdit, Me, "", "")
            If textChangedEvent Is Nothing Then textChangedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtText, Me, "", "")
            If formulaChangedEvent Is Nothing Then formulaChangedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtFormula, Me, "", "")
            If docSavedEvent Is Nothing Then docSavedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeDocSave, Me, "", "")
            If docSavedAsEvent Is Nothing Then docSavedAsEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeDocSaveAs, Me, "", "")

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False when reading FromSheet raises a COMException, and True otherwise. Other
    ''' exception types propagate to the caller.
    ''' </summary>
    Private Function checkFromSheetIsValid(ByVal connectsSubject As Visio.Connects) As Boolean

        Try
            Dim connectsSheet As Visio.Shape = connectsSubject.FromSheet
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds a position label for a connection-point cell. For product shapes the row name is
    ''' parsed: SlotLeft5A leaves 5A after the 8-character prefix, 5 is read from all but the last
    ''' character, and the final A gives the padded label 05. SlotRight3B keeps 3B as it is. For VNE
    ''' shapes the row index is halved, rounding up. Any other case returns an empty label.
    ''' </summary>
    Public Function GetUPosition(ByVal cnxn As Visio.Cell) As String

        Dim strPosition As String = ""

        Try

            Dim strRowName As String
            Dim iPosition As Integer = 0

            strRowName = ""

            If IsNicShape(cnxn.Shape) Then
                If cnxn.Section = Visio.VisSectionIndices.visSectionConnectionPts Then

                    ' The prefix test ignores case because only the upper-cased copy is compared.
                    ' Mid then takes the remainder from the original name.
                    If Left(cnxn.RowName.ToUpper, 8) = "SLOTLEFT" Then
                        strRowName = Mid(cnxn.RowName, 9)
                        iPosition = CType(Left(strRowName, strRowName.Length - 1), Integer)

                    ElseIf Left(cnxn.RowName.ToUpper, 9) = "SLOTRIGHT" Then
                        strRowName = Mid(cnxn.RowName, 10)
                        iPosition = CType(Left(strRowName, strRowName.Length - 1), Integer)

                    End If

                    'What is the latest character of the RowName - for U Pos labelling
                    If Right(strRowName, 1).ToUpper = "A" Then
                        strPosition = Format(iPosition, "00")

                    Else
                        strPosition = strRowName

                    End If
                End If

            ElseIf IsVNEShape(cnxn.Shape) Then
                ' 1U
                If cnxn.Section = Visio.VisSectionIndices.visSectionConnectionPts Then
                    Dim remainder As Integer
                    ' Even rows map to Row/2 and odd rows to (Row+1)/2. Rows 3 and 4 both give 2,
                    ' so each pair of rows shares one label.
                    Math.DivRem(CInt(cnxn.Row), 2, remainder)

                    If remainder = 0 Then
                        iPosition = CInt(cnxn.Row / 2)

                    Else
                        iPosition = CInt((cnxn.Row + 1) / 2)
                    End If

                    strPosition = Format(iPosition, "00")
                End If

            End If

        Catch ex As ApplicationException
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        Catch ex As System.Runtime.InteropServices.COMException
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

        Return strPosition

    End Function

    ''' <summary>
    ''' Returns the 1-based row number for cells in the connection-points or object section (row 0
    ''' gives 1) and 0 for any other section. iPosition and iSlot always hold the same value.
    ''' </summary>
    Public Function GetPosition(ByVal cnxn As Visio.Cell) As Integer

        Dim iPosition As Integer

        Dim iSlot As Integer = 0
        iPosition = 0

        If cnxn.Section = Visio.VisSectionIndices.visSectionConnectionPts Then
            iPosition = cnxn.Row + 1
            iSlot = iPosition

        ElseIf cnxn.Section = Visio.VisSectionIndices.visSectionObject Then
            iPosition = cnxn.Row + 1
            iSlot = iPosition

        End If

        Return iSlot

    End Function

    ''' <summary>
    ''' Reports the sheet that childItem's first connect is glued to. One or two connects give True
    ''' with parentItem set. Zero, or three or more, give False and leave parentItem as passed.
    ''' parentPoint is not written.
    ''' </summary>
    Private Function getConnectedItems(ByVal childItem As Visio.Shape, ByRef parentItem As Visio.Shape, ByRef parentPoint As Integer) As Boolean

        Dim blnOK As Boolean = False

        Try

            If childItem.Connects.Count = 2 Then
                parentItem = childItem.Connects.Item(1).ToSheet
                blnOK = True

            ElseIf childItem.Connects.Count = 1 Then
                parentItem = childItem.Connects.Item(1).ToSheet
                blnOK = True

            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Forwards a new glue connection to the panel. The connecting shape must pass IsNicShape or
    ''' IsVNEShape. A COMException while reading FromSheet ends the handler without logging.
    ''' </summary>
    Private Sub handleConnectionAdded(ByVal connectsSubject As Visio.Connects)

        Try

            Dim childShape As Visio.Shape = Nothing

            Dim parentShape As Visio.Shape = Nothing

            Dim parentPoint As Visio.Cell

            Dim shapeId As String = Nothing
            Dim isProductShape As Boolean = True

            Try

                If Not IsNicShape(connectsSubject.FromSheet) And Not IsVNEShape(connectsSubject.FromSheet) Then
                    isProductShape = False
                Else
                    shapeId = connectsSubject.FromSheet.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)
                End If

            Catch ex As System.Runtime.InteropServices.COMException
                isProductShape = False
                Return
            End Try

            Dim booThere As Boolean

            If isProductShape Then

                ' The parent shape and cell come from childShape.Connects.Item(1), the shape's
                ' first connect, not from connectsSubject. For a shape glued at two ends, that may
                ' be a different connection from the one just added.
                childShape = connectsSubject.FromSheet
                parentShape = childShape.Connects.Item(1).ToSheet
                parentPoint = childShape.Connects.Item(1).ToCell

                Dim parentItem As New MineRo.nicItem(Me, childShape)

                booThere = True

                If booThere Then

                    If theAnchorBar IsNot Nothing Then
                        theAnchorBar.HandleConnectedItems(parentShape, childShape, parentPoint)
                    End If

                Else
                    Exit Sub

                End If

            End If


        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub


    ''' <summary>
    ''' Handles glue removal. For a link whose FromPart is 12, the originating shape is reported as
    ''' disconnected and the method returns. For other links the child's remaining connects decide:
    ''' with none left, the child's item rechecks its connection and the panel is told about child
    ''' and parent; with one or two left, they are inspected for a parent, including a partial item
    ''' found through User.ParentShapeID.
    ''' </summary>
    Private Sub handleConnectionDeleted(ByVal connectsSubject As Visio.Connects)

        Try

            Dim childShape As Visio.Shape = Nothing

            Dim parentShape As Visio.Shape = Nothing
            Dim parentItem As Visio.Shape = Nothing

            Dim originShape As Visio.Shape

            For Each connectedLink As Visio.Connect In connectsSubject

                If connectedLink.FromPart = 12 Then

                    originShape = connectedLink.FromSheet

                    If Not (IsNicShape(originShape) Or IsVNEShape(originShape)) Then
                        Exit For 'This is not a NIC or VNE shape anyway.
                    End If

                    Dim objItem As New nicItem(Me, originShape)

                    If theAnchorBar IsNot Nothing Then
                        theAnchorBar.HandleDisconnectedItem(originShape)
                    End If

                    Exit Sub

                Else
                    parentShape = connectedLink.ToSheet
                    childShape = connectsSubject.FromSheet

                    ' With no connects left the child is free. Its Items entry, if any, rechecks
                    ' its connection before the panel refreshes the child.
                    If childShape.Connects.Count = 0 Then

                        If IsNicShape(childShape) Then

                            If theAnchorBar IsNot Nothing Then

                                ' visGetGUID does not create a GUID, so a shape that never
                                ' received one matches no entry in Items.
                                Dim shapeId As String = childShape.UniqueID(Visio.VisUniqueIDArgs.visGetGUID)

                                If Me.Items.Any(Function(o) o.UniqueID.Equals(shapeId)) Then
                                    Me.Items.First(Function(o) o.UniqueID.Equals(shapeId)).CheckConnection()
                                End If

                                theAnchorBar.HandleDisconnectedItem(childShape)
                            End If

                        End If

                        If IsNicShape(parentShape) Then
                            If theAnchorBar IsNot Nothing Then
                                theAnchorBar.HandleDisconnectedItem(parentShape)
                            End If
                        End If


                    Else

                        If childShape.Connects.Count = 1 Then

                            ' With one connect left, a FromPart of 12 ends the outer loop; any
                            ' other value moves on to the next removed link.
                            If childShape.Connects(1).FromPart = 12 Then
                                parentShape = childShape.Connects(1).ToSheet
                            Else
                                Continue For
                            End If

                            Exit For
                        ElseIf childShape.Connects.Count = 2 Then

                            For Each connectedLink1 As Visio.Connect In childShape.Connects

                                If connectedLink1.FromPart = 12 Then

                                    'Check if other subshape connection is to Partial Item.
                                    If IsNicShape(connectedLink1.ToSheet) Or IsVNEShape(connectedLink1.ToSheet) Then

                                        parentShape = connectedLink.ToSheet


                                        ' A partial item is recognised by a User.ParentShapeID
                                        ' result longer than 10 characters. The parent is then
                                        ' fetched from the same page by that ID.
                                        If connectedLink1.ToSheet.CellExistsU("User.ParentShapeID", Visio.VisExistsFlags.visExistsAnywhere) Then

                                            Dim parentItemID As String = connectedLink1.ToSheet.Cells("User.ParentShapeID").ResultStr("")

                                            If parentItemID.Length > 10 Then 'Partial Item
                                                ' Check if the parent was recently deleted
                                                If Not shapesToDelete.ContainsKey(parentItemID) Then
                                                    ' shapesToDelete holds GUIDs recorded just before a
                                                    ' selection delete, so a parent in that batch is not
                                                    ' looked up. A failed lookup is swallowed so the
                                                    ' panel update below still happens.
                                                    Try
                                                        parentItem = connectedLink1.ToSheet.ContainingPage.Shapes.ItemU("*" & parentItemID)
                                                    Catch

                                                    End Try

                                                End If
                                            End If

                                        End If

                                    End If

                                Else
                                    If IsNicShape(connectedLink1.ToSheet) Or IsVNEShape(connectedLink1.ToSheet) Then
                                        parentShape = connectedLink.ToSheet
                                    End If

                                End If

                                ' This runs once per connect of the child, so with two connects
                                ' the panel is notified twice, each time with parentShape as it
                                ' stands in that pass.
                                If theAnchorBar IsNot Nothing Then
                                    theAnchorBar.HandleDisconnectedItem(parentShape)
                                End If

                            Next

                        End If

                    End If


                End If

            Next


        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Runs before Visio deletes a selection. It gathers the selected product shapes and their
    ''' direct product sub-shapes and records each GUID with its page in shapesToDelete for
    ''' HandleNonePending. It then passes each gathered shape to handleShapeDeleted between
    ''' ExcludeEvents(True) and ExcludeEvents(False). Recording comes first so the queue is complete
    ''' before any panel update.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub HandleBeforeSelectionDelete(ByVal selectionSubject As Visio.Selection)

        Dim nics As New Generic.Queue(Of Visio.Shape)
        Dim connectors As New Generic.Queue(Of Visio.Shape)


        Dim selectionShape As Visio.Shape
        Dim shapeId As String

        ' The Integer counter is used as a Boolean here, so any non-zero value exits.
        If Me.excludingDocumentEvents Then
            Exit Sub
        End If

        Try

            getShapesFromSelection(selectionSubject, nics, connectors)

            For Each selectionShape In nics

                ' visGetOrMakeGUID assigns a GUID when the shape has none, so the key exists even
                ' for shapes that were never tracked.
                shapeId = selectionShape.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)

                Try
                    If shapeId IsNot Nothing AndAlso (Not (shapeId = String.Empty) And Not shapeId.Equals("") And shapeId.Length > 0) Then

                        If Not shapesToDelete.ContainsKey(shapeId) Then
                            shapesToDelete.Add(shapeId, selectionShape.ContainingPageID)
                        End If

                    End If

                Catch ex As Exception
                    ' A failure on one shape is written to the console, and the loop continues
                    ' with the next shape.
                    Console.WriteLine(ex.Message)
                End Try

            Next

            ' The deletes are bracketed by marker events. Because ExcludeEvents only queues
            ' markers, the bracket does not change the counter that VisEventProc tests.
            ExcludeEvents(True)

            ' Dequeue empties the queue as it goes, so each gathered entry is passed to
            ' handleShapeDeleted once. handleShapeDeleted rethrows its errors, which land in the
            ' Catch below.
            Do While nics.Count > 0
                selectionShape = nics.Dequeue

                handleShapeDeleted(selectionShape)

            Loop

            Do While connectors.Count > 0
                selectionShape = connectors.Dequeue

                handleShapeDeleted(selectionShape)

            Loop

            ExcludeEvents(False)


        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub


    ''' <summary>
    ''' Feeds each top-level selected shape to getSubShapes, which does the filtering.
    ''' </summary>
    Private Sub getShapesFromSelection(ByVal selection As Visio.Selection, ByRef nics As Generic.Queue(Of Visio.Shape), ByRef connectors As Generic.Queue(Of Visio.Shape))

        Try
            For Each selectionShape As Visio.Shape In selection
                getSubShapes(selectionShape, nics, connectors)

            Next

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Enqueues subjectShape when it passes IsNicShape or IsVNEShape, then its direct sub-shapes
    ''' that pass the same test. Children of a shape that fails the test are not examined, and
    ''' grandchildren are not visited, so a product nested in a plain group is not collected.
    ''' </summary>
    Private Sub getSubShapes(ByVal subjectShape As Visio.Shape, ByRef nics As Generic.Queue(Of Visio.Shape), ByRef connectors As Generic.Queue(Of Visio.Shape))

        Dim subShape As Visio.Shape

        Try

            If (IsNicShape(subjectShape) Or IsVNEShape(subjectShape)) Then
                nics.Enqueue(subjectShape)
                For Each subShape In subjectShape.Shapes
                    If IsNicShape(subShape) Or IsVNEShape(subShape) Then
                        nics.Enqueue(subShape)
                    End If
                Next


            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    Public Sub HandleBeforeWindowSelDelete(ByVal selectionSubject As Visio.Selection)


        Try

            Dim nics As New Generic.Queue(Of Visio.Shape)
            Dim connectors As New Generic.Queue(Of Visio.Shape)


            Dim selectionShape As Visio.Shape

            If Me.excludingDocumentEvents > 0 Then
                Exit Sub
            End If

            For Each selectionShape In connectors

                If selectionShape.Connects.Count > 0 Then

                End If

            Next


        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Records a newly added product shape. It returns early while Visio is inside the scope tested
    ''' first. Otherwise it stamps the pending drag product's part number onto the shape, adds the
    ''' shape and its product sub-shapes to Items, and clears the drag state. When the explorer
    ''' window is open and visible, it tells the panel about the shape and about sub-shapes whose
    ''' GUID is in itemsList.
    ''' </summary>
    Private Sub handleShapeAddedEvent(ByVal addedShape As Visio.Shape)

        Try

            Dim sourceShape As Visio.Shape = Nothing

            If Me.visioApplication.IsInScope(1051) Then
                Exit Sub
            End If

            If (IsNicShape(addedShape) And Not Me.DragProduct Is Nothing) Then
                ' Writes the part number as a string formula: a DragProduct with PartNumber AB-12
                ' gives FormulaU ="AB-12".
                addedShape.Cells("Prop.PartNumber").FormulaU = "=""" & Me.DragProduct.PartNumber & """"
            End If


            If IsNicShape(addedShape) Then
                addItem(addedShape)

            ElseIf IsVNEShape(addedShape) Then
                addItem(addedShape)

            End If
            ' Drag state is cleared after each shape this handler processes. When one drop
            ' delivers several shapes, only the first one handled receives the dragged part
            ' number.
            Me.DragProduct = Nothing
            Me.DragSource = Nothing

            ' IsExplorerWindowOpen requires the panel window to be visible as well as present, so
            ' a hidden panel is not updated here.
            If (Not theAnchorBar Is Nothing) And IsExplorerWindowOpen() Then
                If IsNicShape(addedShape) Or IsVNEShape(addedShape) Then
                    theAnchorBar.HandleShapeAdded(addedShape)

                    'Updating the children 
                    For Each subShape As Visio.Shape In addedShape.Shapes
                        If IsNicShape(subShape) Then
                            ' visGetGUID does not create a GUID, so a sub-shape without one cannot
                            ' match a key.
                            If itemsList.ContainsKey(subShape.UniqueID(Visio.VisUniqueIDArgs.visGetGUID)) Then
                                theAnchorBar.HandleShapeAdded(subShape)
                            End If
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Handles a 1-D VNE master (OneD non-zero) added to the document without a Prop.UPosition
    ''' cell. The document's copy of the master is opened for editing, handed to
    ''' ShapeChanger.AddPropCell for a UPosition row, and closed again. Open returns an editable
    ''' copy and Close commits the edit to the master.
    ''' </summary>
    Private Sub handleMasterAddedEvent(ByVal addedMaster As Visio.Master)
        Try

            Dim masterShape As Visio.Shape = Nothing

            masterShape = addedMaster.Shapes.Item(1)

            If IsVNEShape(masterShape) And masterShape.OneD <> 0 Then
                If masterShape.CellExistsU("Prop.UPosition", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                    Dim newMaster As Visio.Master = addedMaster.Open()
                    Dim shapeChanger = New ShapeChanger()

                    ' Chr(34) wraps the label, prompt and value in quotes so they are stored as
                    ' string formulas; the value is the text 0.
                    shapeChanger.AddPropCell(newMaster.Shapes.Item(1), "UPosition", Chr(34) & "U Position" & Chr(34), Chr(34) & "U Position" & Chr(34), 0, "", "", Chr(34) & "0" & Chr(34), "", "", "", "")

                    newMaster.Close()

                End If

            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds this page's entries in Items. Entries whose page name matches are removed, then
    ''' each top-level shape that passes IsNicShape goes through addItem, which also picks up its
    ''' product sub-shapes. VNE shapes are not collected here. IsClosing is tested before the
    ''' removal and before each shape, so a closing document stops early.
    ''' </summary>
    Public Sub CollectItems(ByVal pag As Visio.Page)
        Try

            Dim thePage = pag
            ' The query is deferred: it reads Items only when it is enumerated below.
            Dim pageItems = From item In Items
                            Where item.Page.Name.Equals(thePage.Name)

            If Me.IsClosing Then
                Exit Sub
            End If

            ' Reverse buffers the matching entries before the first Remove, so removing from Items
            ' does not disturb the query that reads Items.
            For Each item As nicItem In pageItems.Reverse
                Items.Remove(item)
            Next

            For Each subShape As Visio.Shape In thePage.Shapes
                If Me.IsClosing Then
                    Exit Sub
                End If
                If IsNicShape(subShape) Then
                    addItem(subShape)
                End If
            Next

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a shape and its direct product sub-shapes to Items as nicItem wrappers. The top-level
    ''' shape is kept when its Quantity is above zero or its product's Range is n/a. Sub-shapes need
    ''' a Quantity above zero and get no Range exception. A UniqueID already present is skipped.
    ''' Example: a parent with Quantity 0 and Range n/a is kept, while a child with Quantity 0 is
    ''' dropped.
    ''' </summary>
    Private Sub addItem(ByVal addedShape As Visio.Shape)

        Try

            Dim newItem As New nicItem(Me, addedShape)

            If newItem.Quantity > 0 Or newItem.NICProduct.Range = "n/a" Then
                If Not Items.Any(Function(o) o.UniqueID.Equals(newItem.UniqueID)) Then
                    Items.Add(newItem)
                End If
            End If

            For Each subShape As Visio.Shape In addedShape.Shapes
                If IsNicShape(subShape) Then
                    Dim theItem As New nicItem(Me, subShape)
                    If theItem.Quantity > 0 Then
                        If Not Items.Any(Function(o) o.UniqueID.Equals(theItem.UniqueID)) Then
                            Items.Add(theItem)
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Forgets a deleted shape: its GUID key is removed from itemsList and, when the explorer
    ''' window is open and visible, the panel is told. Items is not changed here. A Nothing shape is
    ''' ignored, and a shape without a GUID is skipped because visGetGUID does not create one.
    ''' Errors are rethrown to the caller.
    ''' </summary>
    Private Sub handleShapeDeleted(ByVal deletedShape As Visio.Shape)

        Dim shapeId As String
        Dim iUndoScope As Int32

        Try

            If deletedShape Is Nothing Then
                Exit Sub
            End If

            shapeId = deletedShape.UniqueID(Visio.VisUniqueIDArgs.visGetGUID)

            If shapeId.Length > 0 Then


                If itemsList.ContainsKey(shapeId) Then
                    itemsList.Remove(shapeId)
                End If

                If (Not theAnchorBar Is Nothing) And IsExplorerWindowOpen() Then
                    theAnchorBar.HandleShapeDeleted(deletedShape, False, Nothing)
                End If

            End If

        Catch ex As Exception
            If iUndoScope Then
                Me.visioApplication.EndUndoScope(iUndoScope, False)
            End If
            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Replays queued part-number and quantity changes to the panel. Each entry's page is found by
    ''' ID and its shape by GUID; a COMException from the shape lookup skips that entry. A failure
    ''' outside the inner Try, such as a page ID that no longer resolves, ends the loop through the
    ''' outer Catch.
    ''' </summary>
    Private Sub handleShapesToUpdate()

        Try

            If Me.shapesToUpdate.Count > 0 Then

                Dim pag As Visio.Page
                Dim shapeId As String

                For Each kvp As KeyValuePair(Of String, Int32) In Me.shapesToUpdate
                    shapeId = kvp.Key
                    pag = Me.visioDocument.Pages.ItemFromID(kvp.Value)

                    Try
                        Dim aShape = pag.Shapes.ItemU("*" & shapeId)
                        If aShape IsNot Nothing Then
                            Me.theAnchorBar.HandleItemNameChanged(aShape)
                            aShape = Nothing
                        End If
                    Catch ex As COMException
                    End Try

                Next

            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

        ' The queue is cleared after the Try, so entries are dropped even when the loop stopped
        ' early, and a failing entry is not retried on the next pass.
        Me.shapesToUpdate.Clear()

    End Sub


    Private Sub handleShapesToDelete()

        Try
            If Me.shapesToDelete.Count > 0 Then

                Dim pag As Visio.Page
                Dim shapeId As String

                For Each kvp As KeyValuePair(Of String, Int32) In Me.shapesToDelete
                    shapeId = kvp.Key
                    pag = Me.visioDocument.Pages.ItemFromID(kvp.Value)

                    Try

                    Catch ex As COMException
                    End Try
                Next

            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Processes the deferred work in order. The panel is refreshed with the active document's
    ''' pages; the delete queue is handled and cleared between ExcludeEvents markers; queued updates
    ''' are replayed between markers and followed by PurgeUndo; finally the panel is refreshed again
    ''' so it reflects the updates.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub HandleNonePending()

        Try

            Dim shapesDeleted As Boolean = False

            If theAnchorBar IsNot Nothing Then
                theAnchorBar.HandleNonePending(Me.visioApplication.ActiveDocument.Pages)
            End If

            If Me.shapesToDelete.Count > 0 Then
                ExcludeEvents(True)
                shapesDeleted = True
            End If

            handleShapesToDelete()

            ' The queue is cleared only in the branch that opened the marker bracket, which keeps
            ' ExcludeEvents(True) and ExcludeEvents(False) paired.
            If shapesDeleted Then
                Me.shapesToDelete.Clear()
                ExcludeEvents(False)

            End If


            If Me.shapesToUpdate.Count > 0 Then
                ExcludeEvents(True)
                handleShapesToUpdate()
                ' PurgeUndo empties Visio's undo queue, so after queued updates run the user
                ' cannot undo actions taken before this point.
                visioApplication.PurgeUndo()
                ExcludeEvents(False)

            End If

            If theAnchorBar IsNot Nothing Then
                theAnchorBar.HandleNonePending(Me.visioApplication.ActiveDocument.Pages)
            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub


    ''' <summary>
    ''' Gathers the selected product shapes and their direct product sub-shapes and hands them to
    ''' the panel together with the selection's page. Nothing happens while the exclusion counter is
    ''' above zero or when there is no panel.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub HandleSelectionChanged(ByVal selectionSubject As Visio.Selection)

        Try

            Dim nics As New Generic.Queue(Of Visio.Shape)
            Dim connectors As New Generic.Queue(Of Visio.Shape)


            If Me.excludingDocumentEvents > 0 Then
                Exit Sub
            End If

            getShapesFromSelection(selectionSubject, nics, connectors)

            If theAnchorBar IsNot Nothing Then
                theAnchorBar.HandleSelectionChanged(selectionSubject.ContainingPage, nics, connectors)
            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Looks up a master by name in the application's active document, which may not be this
    ''' drawing's document. A missing name raises a COMException that is logged and shown, and the
    ''' method returns Nothing.
    ''' </summary>
    Friend Function GetMaster(ByVal masterName As String) As Visio.Master

        Dim srcMaster As Visio.Master = Nothing

        Try

            srcMaster = Me.visioApplication.ActiveDocument.Masters.Item(masterName)
        Catch ex As System.Runtime.InteropServices.COMException
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

        Return srcMaster

    End Function

    ''' <summary>
    ''' Returns the stencils docked in the first application window whose document name equals
    ''' doc.Name, as filled in by DockedStencils. Returns Nothing while this drawing is closing,
    ''' while the add-in is quitting, or when no window matches.
    ''' </summary>
    Public Function GetStencilNames(ByVal doc As Visio.Document) As Array
        Dim theStencils As Array = Nothing

        Try

            Dim vWin As Visio.Window = Nothing

            If Not IsClosing And Not Globals.ThisAddIn.AppEventSink.IsQuiting Then

                For Each vWin In doc.Application.Windows
                    If vWin.Document.Name.Equals(doc.Name) Then
                        vWin.DockedStencils(theStencils)
                        Exit For
                    End If
                Next
            End If

        Catch ex As System.Runtime.InteropServices.COMException
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

        Return theStencils
    End Function

    ''' <summary>
    ''' Parses criteria of the form field:value separated by semicolons. Field m matches products by
    ''' MasterName and field p by PartNumber, both ignoring case; other fields and pieces without a
    ''' colon are ignored. Results follow catalogue order and skip part numbers already collected.
    ''' Example: m:rack;p:ab-1 returns every product whose master name is rack, then ab-1 if it is
    ''' not already there. A further colon cuts the value, so p:a:b searches for a.
    ''' </summary>
    Public Function GetFilteredProducts(ByVal criteria As String) As IEnumerable(Of MineRo.nicProduct)
        Dim theFilteredItems As New ObjectModel.Collection(Of MineRo.nicProduct)

        Try

            Dim splitCriteria, splitItem As String()
            Dim i As Integer
            Dim field As String

            splitCriteria = criteria.Split(CChar(";"))

            For i = splitCriteria.GetLowerBound(0) To splitCriteria.GetUpperBound(0)
                splitItem = CType(splitCriteria.GetValue(i).Split(":"), String())

                If splitItem.GetUpperBound(0) > 0 Then

                    field = splitItem.GetValue(0).ToString.ToLower

                    Select Case field

                        Case "m"
                            Dim theCriteria As String = splitItem.GetValue(1).ToString.ToLower
                            'Filter on the MasterName field - collect by master...
                            Dim matchingProducts = (From sp In Products
                                                Where sp.MasterName.ToLower.Equals(theCriteria))

                            For Each itm In matchingProducts.ToList
                                If Not theFilteredItems.Any(Function(o) o.PartNumber.ToLower.Equals((itm.PartNumber.ToLower))) Then
                                    theFilteredItems.Add(itm)
                                End If
                            Next

                        Case "p"
                            Dim theCriteria As String = splitItem.GetValue(1).ToString.ToLower
                            'Filter on the PartNumber field - collect by part numbers...
                            Dim matchingProducts = (From sp In Products
                                                Where sp.PartNumber.ToLower.Equals(theCriteria))

                            For Each itm In matchingProducts.ToList
                                If Not theFilteredItems.Any(Function(o) o.PartNumber.ToLower.Equals((itm.PartNumber.ToLower))) Then
                                    theFilteredItems.Add(itm)
                                End If
                            Next

                    End Select

                End If

            Next

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

        Return theFilteredItems

    End Function
    ''' <summary>
    ''' Fills free connection rows of a target shape with instances of a chosen product. Products
    ''' come from GetFilteredProducts(args) and free rows from getAvailableConnections; the user
    ''' picks the product and the count in the SelectProduct form. The drops and glues run inside
    ''' one undo scope, which is committed at the end and cancelled in the Catch, so one undo
    ''' removes the whole set and a failure rolls it back.
    ''' </summary>
    Public Sub AddProductsToItem(ByVal shpTarget As Visio.Shape, ByVal args As String)

        Dim iUndoScope As Integer

        Dim iColumn As Integer
        Dim iStart, iFirst, iCount, iFinish, iTotal, iIndex As Integer
        Dim shpNew As Visio.Shape = Nothing
        Dim iMaster As Integer = 0
        Dim bDownwards As Boolean
        Dim iInstances() As Integer = Nothing
        Dim dPrev As Double
        Dim skipped As Boolean

        Dim strTitle As String

        Try
            iTotal = 0
            iStart = 0
            iFinish = 0
            iCount = 0
            shpNew = Nothing
            iMaster = 0
            bDownwards = False
            iInstances = Nothing
            strTitle = "Add Products to Item"

            If shpTarget Is Nothing Then Exit Sub

            ' not a Visio master
            If shpTarget.Master Is Nothing Then Exit Sub

            Dim theProducts As ObjectModel.Collection(Of MineRo.nicProduct) = GetFilteredProducts(args)
            If theProducts Is Nothing And theProducts.Count = 0 Then Exit Sub

            ' getAvailableConnections returns iStart as the row after the highest qualifying
            ' occupied row, iFinish as the last row of the point type, and iInstances marking rows
            ' of that type with 1. Example: with rows 0 to 9, type rows 2 to 9 and a qualifying
            ' connect on row 4, iStart is 5 and iFinish is 9, so five copies are offered.
            getAvailableConnections(shpTarget, iFirst, iStart, iFinish, iMaster, bDownwards, iInstances)

            Dim bSourceIsHorizontal, bTargetIsHorizontal As Boolean
            bSourceIsHorizontal = False
            bTargetIsHorizontal = False

            getSkippedPoint(shpTarget, iStart, bSourceIsHorizontal, bTargetIsHorizontal, bDownwards)

            ' iFirst stays -1 when the target has no row of the point type. This exit comes before
            ' iInstances is read, and iInstances is Nothing when the target has no connection rows
            ' at all.
            If iFirst < 0 Then Exit Sub

            If iFinish - iStart < 0 Then
                Dim strMsg As String = "Sorry, but there are no free ports at the end of this item."
                MessageBox.Show(strMsg, My.Resources.AppName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            If theProducts.Count = 0 Then
                Dim strMsg As String = "Sorry, but no products have been found." & ControlChars.NewLine &
                "Please ensure that the relevant Nortavel stencil is open before opening the MineRo Explorer, and then try this command again."
                MessageBox.Show(strMsg, My.Resources.AppName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim frmSelect As New SelectProduct
            frmSelect.FillList(theProducts)

            iColumn = 0
            For iLoop As Integer = 0 To iInstances.GetUpperBound(0)
                If iInstances.GetValue(iLoop) = 1 Then
                    iColumn += 1
                End If
            Next

            ' The count offered is the free span iFinish - iStart + 1, which is also the default
            ' value.
            frmSelect.NumericUpDown1.Maximum = iFinish - iStart + 1
            frmSelect.NumericUpDown1.Value = iFinish - iStart + 1


            ' And evaluates all three operands, so the dialog is shown first and the list
            ' selection and count are read afterwards, whatever the dialog returns.
            If frmSelect.ShowDialog() = Windows.Forms.DialogResult.OK And frmSelect.lsvResults.SelectedItems.Count > 0 And frmSelect.NumericUpDown1.Value > 0 Then
                iUndoScope = Me.Document.Application.BeginUndoScope("Add Items")

                Dim theProduct As MineRo.nicProduct = CType(frmSelect.lsvResults.SelectedItems(0).Tag, MineRo.nicProduct)
                Dim theMaster As Visio.Master = theProduct.Master.Master

                iTotal = CInt(frmSelect.NumericUpDown1.Value)
                frmSelect.Dispose()

                ' iCount starts at iStart and is raised before use, so the first cell tried is
                ' Connections.X(iStart+1), the 1-based name of zero-based row iStart; with iStart
                ' 5 that is Connections.X6. The loop ends when the named cell is missing or when
                ' iTotal copies have been placed.
                iCount = iStart
                iIndex = 0
                For iConn As Integer = 0 To iStart + iInstances.Length
                    iCount += 1

                    If shpTarget.CellExistsU("Connections.X" & iCount, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                        Exit For
                    End If

                    'If the type of point is not in the requested range, then skip this connection.
                    skipped = Not (shpTarget.Cells("Connections.Type[" & iCount & "]").ResultIU = iMaster)

                    Dim dCurr As Double = shpTarget.Cells("Connections.X" & iCount).ResultIU

                    ' From the second copy on, a row is skipped when 90 percent of the product
                    ' width exceeds the gap to the last placed copy. Example: with a width of 1.0
                    ' in and the previous copy at X 2.0, a row at 2.8 leaves a gap of 0.8 and is
                    ' skipped, while a row at 3.0 leaves 1.0 and is used.
                    If iIndex > 0 And theProduct.Width.Length > 0 Then

                        'Check if the product width is greater than the range between the points
                        Dim dProductWidth As Double = Globals.ThisAddIn.Application.ConvertResult(theProduct.Width, Nothing, "in")
                        If (dProductWidth * 0.9) > (dCurr - dPrev) Then
                            skipped = True
                        End If

                    End If

                    If Not skipped Then

                        dPrev = dCurr
                        ' The copy is dropped at the page origin, then moved into place by gluing
                        ' its first connection row, Connections.X1, to the target row.
                        shpNew = shpTarget.ContainingPage.Drop(theMaster, 0, 0)
                        shpNew.Cells("Prop.PartNumber").FormulaU = "=""" & theProduct.PartNumber & """"

                        shpNew.Cells("Connections.X1").GlueTo(shpTarget.Cells("Connections.X" & iCount))
                        iIndex += 1

                    End If

                    If iIndex >= iTotal Then
                        Exit For
                    End If

                Next

                Me.Document.Application.EndUndoScope(iUndoScope, True)

            Else
                frmSelect.Dispose()
                Exit Sub
            End If

        Catch ex As Exception
            ' A non-zero scope ID means BeginUndoScope ran; ending the scope with False rolls back
            ' the copies already placed.
            If iUndoScope Then Me.Document.Application.EndUndoScope(iUndoScope, False)
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

    End Sub

    Public Sub AddMore(ByVal shpItem As Visio.Shape)

        'Adds more copies of the shpItem, and attaches them at the correct spot

        Dim iUndoScope As Integer
        Dim shpTarget As Visio.Shape = Nothing
        Dim iStart, iFirst, iCount, iTotal, iSkipped, iStep, iUPoint As Integer
        Dim dFirst, dTo, dLast, dLastGood As Integer
        Dim bDownwards As Boolean
        Dim cnx As Visio.Connect = Nothing
        Dim iInstances() As Integer = Nothing
        Dim dItemWidth, dItemHeight As Double
        Dim dLeft, dRight, dBottom, dTop As Double

        Dim theWindowSel As Visio.Selection = Nothing
        Dim bSourceIsHorizontal, bTargetIsHorizontal As Boolean
        bSourceIsHorizontal = False
        bTargetIsHorizontal = False


        Dim strMore As String = "", strList As String = "", strTitle As String = "Snap-In Repeater"
        Dim strReply As Object = Nothing

        Dim dicShapes As Dictionary(Of String, Visio.Shape) = New Dictionary(Of String, Visio.Shape)

        Try
            If shpItem Is Nothing Then Exit Sub

            ' not a Visio master
            If shpItem.Master Is Nothing Then Exit Sub

            ' not docked on previous item
            If shpItem.Connects.Count = 0 Then
                MsgBox("Sorry, you must have already glued this " & shpItem.Master.Name & " to a suitable shape!", MsgBoxStyle.Information, strTitle)
                Exit Sub
            End If

            ' checkConnections finds the target, the start row, the point type, the direction, and
            ' the rows held by other selected shapes on that target. getConnectionSteps then
            ' counts free rows ahead, the user confirms a count, and connectItems glues shpItem
            ' and its partners onto the rows in range inside one undo scope.
            checkConnections(shpItem, shpTarget, cnx, iStart, iUPoint, bDownwards, iInstances)

            If cnx Is Nothing Then Exit Sub


            If iStart < 0 Then Exit Sub

            theWindowSel = shpItem.Application.ActiveWindow.Selection

            ' The selection's bounding box is the area that isPointCovered tests projected rows
            ' against.
            theWindowSel.BoundingBox(CType(Visio.VisBoundingBoxArgs.visBBoxExtents, Short), dLeft, dBottom, dRight, dTop)
            ' getShapeList also fills dicShapes with the selection's NameIDs. isAlreadyConnected
            ' uses them so that rows held by the selection itself do not count as taken.
            strList = getShapeList(theWindowSel, dicShapes)

            'Get the Net Margin
            getConnectionSteps(shpItem, shpTarget, bDownwards, iStart, iUPoint, dLeft, dRight, dBottom, dTop, dicShapes, iStep, iSkipped, iFirst, bSourceIsHorizontal, bTargetIsHorizontal, iCount, dItemWidth, dItemHeight)

            ' iCount receives iRemaining from getConnectionSteps, the number of usable rows
            ' counted ahead of the start row.
            If iCount = 0 Then
                Dim strMsg As String = "Sorry, but there are no free ports at the end of this item."
                MessageBox.Show(strMsg, My.Resources.AppName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            strMore = "How many more (" & theWindowSel.Count & " items) :" & strList & vbNewLine & " do you want to add?"

            strReply = InputBox(strMore, shpItem.Master.Name & " Repeater", iCount.ToString)
            ' A cancelled InputBox returns an empty string, which exits here.
            If Len(strReply) = 0 Then Exit Sub

            If Not IsNumeric(strReply) Then
                MsgBox("Sorry, you must enter a number!", MsgBoxStyle.Information, strTitle)
                Exit Sub
            End If

            iTotal = CInt(strReply)

            ' A negative count reverses the direction: -3 means three positions the other way,
            ' with iFirst taken from the skip count that getConnectionSteps returned.
            If iTotal < 0 Then
                bDownwards = Not bDownwards
                iTotal = Math.Abs(iTotal)
                iFirst = iSkipped
            End If

            'Need to pass along Item Height to see if this (next) item can fit in the one above.
            iSkipped = getSkippedPoint(shpTarget, iStart, bSourceIsHorizontal, bTargetIsHorizontal, bDownwards)

            dLast = -1


            iUndoScope = Document.Application.BeginUndoScope("Add More")

            dLastGood = iStart
            ' The row range covers iTotal steps of iFirst+1 rows. Upward example: iStart 4, iTotal
            ' 3 and iFirst 1 give dFirst 5 and dTo 5 + 6 - 1 = 10. Downward with the same values:
            ' dFirst 3 and dTo 3 - 6 + 1 = -2, which is clamped to 0 below. The d-prefixed
            ' variables are Integers.
            If Not bDownwards Then
                dFirst = iStart + 1
                dTo = dFirst + (iTotal * (iFirst + 1)) + dLast

                iStep = 1

            Else
                dFirst = iStart - 1
                dTo = dFirst - (iTotal * (iFirst + 1)) + 1

                iStep = -1

            End If

            iSkipped = 0

            If dTo < 0 Then dTo = 0

            connectItems(shpItem, shpTarget, theWindowSel, dFirst, dTo, iStep, dLastGood, iStart, iUPoint, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, dLeft, dRight, dBottom, dTop, iInstances)

            Document.Application.EndUndoScope(iUndoScope, True)

            Exit Sub

        Catch ex As Exception
            If iUndoScope Then Document.Application.EndUndoScope(iUndoScope, False)
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Reglues the selection a number of positions along its target. The step size comes from
    ''' getSkippedPoint for the final direction, and moveItems tries the single row iStart plus or
    ''' minus iAdd times that step. With iStart 4, an answer of 2 and a step of 2, the row tried is
    ''' 8 going up and 0 going down. The selection captured at the start is restored afterwards.
    ''' </summary>
    Public Sub MoveShape(ByVal shpItem As Visio.Shape)

        'Moves the shpItem (and the selection) along the connection points of its target

        Dim shpTarget As Visio.Shape = Nothing
        Dim iStart, iFirst, iFinish, iLastSkipped, iStep, iUPoint As Integer
        Dim bDownwards As Boolean
        Dim cnx As Visio.Connect = Nothing
        Dim iInstances() As Integer = Nothing
        Dim dItemWidth, dItemHeight As Double
        Dim dLeft, dRight, dBottom, dTop As Double

        Dim theWindowSel As Visio.Selection = Nothing
        Dim bSourceIsHorizontal, bTargetIsHorizontal As Boolean

        Dim strMore, strList, strTitle As String, vReply As Object
        Dim dicShapes As Dictionary(Of String, Visio.Shape)


        Try
            shpTarget = Nothing
            cnx = Nothing
            iInstances = Nothing
            theWindowSel = Nothing
            dicShapes = New Dictionary(Of String, Visio.Shape)
            strTitle = "Move Snap-In"

            ' not docked on previous item
            If shpItem.Connects.Count = 0 Then
                MsgBox("Sorry, you must have already glued this " & shpItem.Master.Name & " to a suitable shape!", MsgBoxStyle.Information, strTitle)
                Exit Sub
            End If

            checkConnections(shpItem, shpTarget, cnx, iStart, iUPoint, bDownwards, iInstances)

            If cnx Is Nothing Then Exit Sub

            theWindowSel = shpItem.Application.ActiveWindow.Selection

            theWindowSel.BoundingBox(CType(Visio.VisBoundingBoxArgs.visBBoxExtents, Short), dLeft, dBottom, dRight, dTop)
            strList = getShapeList(theWindowSel, dicShapes)

            'Get the Net Margin
            getConnectionSteps(shpItem, shpTarget, bDownwards, iStart, iUPoint, dLeft, dRight, dBottom, dTop, dicShapes, iStep, iLastSkipped, iFirst, bSourceIsHorizontal, bTargetIsHorizontal, iFinish, dItemWidth, dItemHeight)

            strMore = "How many positions do you want to move (" & theWindowSel.Count & " items) :" & strList & " ?"
            vReply = InputBox(strMore, shpItem.Master.Name & " Mover", 1.ToString)
            If Len(vReply) = 0 Then Exit Sub

            If Not IsNumeric(vReply) Then
                MsgBox("Sorry, you must enter a number!", MsgBoxStyle.Information, strTitle)
                Exit Sub
            End If

            Dim iAdd As Integer = CType(vReply, Integer)
            If CInt(vReply) < 0 Then
                bDownwards = Not bDownwards
                iAdd = Math.Abs(iAdd)
                iFirst = iLastSkipped
            End If

            iLastSkipped = getSkippedPoint(shpTarget, iStart, bSourceIsHorizontal, bTargetIsHorizontal, bDownwards)

            Dim iTo, iFrom As Integer
            If Not bDownwards Then
                iTo = iStart + iAdd * iLastSkipped
                iFrom = iTo + (1 * (iLastSkipped + 1)) - 1
                iStep = 1

            Else

                iTo = iStart - (iAdd * iLastSkipped)
                iFrom = iTo - (1 * (iLastSkipped + 1)) + 1
                iStep = -1

            End If

            ' This clamp applies to iFrom; the row actually tried is iTo.
            If iFrom < 0 Then iFrom = 0

            ' put the missing event filter on ...
            If Not isMoving Then
                isMoving = True

                ' moveItems works on the single row in its iPort parameter, which receives iTo
                ' here.
                moveItems(shpItem, shpTarget, theWindowSel, iTo, iFrom, iStep, iStart, iStart, iUPoint, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, iInstances, dicShapes)
                shpItem.Application.ActiveWindow.Selection = theWindowSel
                isMoving = False

            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Selects, depth first, the shapes glued to shpIn through FromConnects, then the shapes glued
    ''' to those. The first call clears the window selection unless bDontDeselect is True, and the
    ''' recursive calls pass True so the selection grows. dicShapes is local to each call, so it
    ''' stops a shape being visited twice from the same parent, not across the whole walk.
    ''' </summary>
    Public Sub SelectConnected(ByRef shpIn As Visio.Shape, ByVal bChildren As Boolean, ByVal bIncludeSource As Boolean, ByVal bDontDeselect As Boolean, ByRef colShapes As Collection)

        Try
            Dim theLink As Visio.Connect,
            dicShapes As New Dictionary(Of String, Visio.Shape),
            strFrom As String, strTo As String

            If bChildren Then
                strFrom = "BeginX"
                strTo = "EndX"
            Else
                strTo = "BeginX"
                strFrom = "EndX"
            End If

            If Not bDontDeselect Then
                shpIn.Application.ActiveWindow.DeselectAll()
            End If

            If bIncludeSource Then
                shpIn.Application.ActiveWindow.Select(shpIn, Visio.VisSelectArgs.visSelect)
            End If

            For Each theLink In shpIn.FromConnects
                If Not dicShapes.ContainsKey(theLink.FromSheet.NameID) Then
                    dicShapes.Add(theLink.FromSheet.NameID, theLink.FromSheet)
                    shpIn.Application.ActiveWindow.Select(theLink.FromSheet, Visio.VisSelectArgs.visSelect)
                    SelectConnected(theLink.FromSheet, True, True, True, Nothing)

                End If
            Next

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Walks target rows from iPort to iTo in steps of iStep and stops at the first row that does
    ''' not exist. A row that isPointCovered reports as covered is skipped. On a row of the point
    ''' type, connectPoint glues shpItem, and each other selected shape is glued at the offset from
    ''' that row that it had from iStart.
    ''' </summary>
    Private Sub connectItems(ByVal shpItem As Visio.Shape, ByVal shpTarget As Visio.Shape, ByVal sel As Visio.Selection, ByVal iPort As Integer, ByVal iTo As Integer, ByVal iStep As Integer, ByVal iLastGoodPort As Integer, ByVal iStart As Integer, ByVal iPointType As Integer, ByVal bDownwards As Boolean, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean, ByVal dLeft As Double, ByVal dRight As Double, ByVal dBottom As Double, ByVal dTop As Double, ByRef aryPorts() As Integer)

        Dim bIsCovered As Boolean
        Dim iPoint As Integer
        Dim iPrev As Integer
        Dim iSkip As Integer
        Dim iLoop As Integer
        Dim iPort2 As Integer
        Dim iSkipped As Integer

        Dim shpSel As Visio.Shape
        Dim dLeft1, dRight1, dTop1, dBottom1 As Double

        Try
            For iPoint = iPort To iTo Step iStep

                If shpTarget.CellsSRCExists(Visio.VisSectionIndices.visSectionConnectionPts, iPoint, Visio.VisCellIndices.visCnnctX, False) = 0 Then Exit For

                dLeft1 = 0
                dRight1 = 0
                dBottom1 = 0
                dTop1 = 0

                shpItem.BoundingBox(CType(Visio.VisBoundingBoxArgs.visBBoxExtents, Short), dLeft1, dTop1, dRight1, dBottom1)

                If isPointCovered(shpItem, shpTarget, iStart, iLastGoodPort, iPoint, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, dLeft, dRight, dBottom, dTop) Then
                    bIsCovered = True
                    iSkipped += 1
                    Continue For 'This point will be covered by the old item/block.
                Else
                    bIsCovered = False

                End If

                If shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, iPoint, Visio.VisCellIndices.visCnnctType).ResultIU = iPointType Then

                    connectPoint(shpItem, shpTarget, iPoint, iStart, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, iPointType, iLastGoodPort, iSkipped)

                    iLoop = 0
                    For Each shpSel In sel
                        If shpSel IsNot shpItem Then

                            ' A partner keeps its original offset: one that sat on row 6 while the
                            ' primary started on row 4 goes to row 11 when the primary is placed
                            ' on row 9. aryPorts is indexed in selection order with shpItem left
                            ' out, the same order checkConnections used when it filled the array.
                            iPort2 = iPoint + aryPorts(iLoop) - iStart

                            'Filter to only connect to connections with the same point type
                            connectPoint(shpSel, shpTarget, iPort2, iStart, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, iPointType, iPrev, iSkip)

                            iLoop += 1

                        End If
                    Next shpSel
                End If

            Next iPoint

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Glues one shape to target row iPort when the row exists, its D cell is zero, its type equals
    ''' iPointType, nothing else is glued there, and ignorePoint accepts it. On success the caller's
    ''' iLastGoodPort becomes iPort and iSkipped resets to 0.
    ''' </summary>
    Private Sub connectPoint(ByVal shpItem As Visio.Shape, ByVal shpTarget As Visio.Shape, ByVal iPort As Integer, ByVal iStart As Integer, ByVal bDownwards As Boolean, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean, ByVal iPointType As Integer, ByRef iLastGoodPort As Integer, ByRef iSkipped As Integer)

        Dim theCnx As Visio.Cell

        Try

            If shpTarget.RowExists(Visio.VisSectionIndices.visSectionConnectionPts, iPort, False) = 0 Then Exit Sub

            theCnx = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, iPort, Visio.VisCellIndices.visCnnctD)

            If theCnx.ResultIU = 0 Then
                If shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, iPort, Visio.VisCellIndices.visCnnctType).ResultIU = iPointType Then
                    ' check if there is not already a connection glued here...

                    If isAlreadyConnected(shpTarget, iPort, Nothing) Then
                        Exit Sub
                    End If

                    ' don't glue this one onto ignored points
                    If ignorePoint(shpItem, shpTarget, iStart, iPort, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal) Then
                        Exit Sub

                    Else

                        ' SelectConnected replaces the window selection with shpItem and the
                        ' shapes glued to it. PrimaryItem, the first shape selected, is then
                        ' shpItem, and that is the shape that gets glued. The window selection
                        ' stays changed after this method returns.
                        Me.SelectConnected(shpItem, True, True, False, Nothing)

                        Dim theSelection As Visio.Selection = shpItem.Application.ActiveWindow.Selection.Duplicate
                        theSelection = shpItem.Application.ActiveWindow.Selection
                        Dim tmpItem As Visio.Shape = theSelection.PrimaryItem

                        If tmpItem.OneD = 0 Then
                            ' & binds more loosely than +, so iPort + 1 is computed before
                            ' concatenation: iPort 4 gives Connections.X5, the 1-based name of
                            ' zero-based row 4. A 2-D shape glues its first connection row; a 1-D
                            ' shape glues BeginX here and EndX to the next row at the same Y,
                            ' found by getEndPoint.
                            tmpItem.Cells("Connections.X1").GlueTo(shpTarget.Cells("Connections.X" & iPort + 1))
                        Else

                            tmpItem.Cells("BeginX").GlueTo(shpTarget.Cells("Connections.X" & iPort + 1))
                            tmpItem.Cells("EndX").GlueTo(getEndPoint(shpTarget.Cells("Connections.X" & iPort + 1)))
                        End If

                        iLastGoodPort = iPort
                        iSkipped = 0

                    End If
                End If
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Scans the target's connection rows for point type 2. aryPorts gets one entry per row, 1 for
    ''' rows of that type and 0 otherwise. iEnd finishes at the last such row, and iFirst becomes 0
    ''' once one is found. bDownwards follows User.NumberDown when that cell exists and is otherwise
    ''' left as passed.
    ''' </summary>
    Private Sub getAvailableConnections(ByVal shpTarget As Visio.Shape, ByRef iFirst As Integer, ByRef iStart As Integer, ByRef iEnd As Integer, ByRef iPointType As Integer, ByRef bDownwards As Boolean, ByRef aryPorts() As Integer)
        Dim iRow As Integer
        Dim cnxLink As Visio.Connect
        Try
            iFirst = -1
            iStart = 0

            If shpTarget.CellExistsU("User.NumberDown", Visio.VisExistsFlags.visExistsAnywhere) Then
                bDownwards = shpTarget.Cells("User.NumberDown").ResultIU <> 0
            End If

            iEnd = -1

            iPointType = 2

            For iRow = 0 To shpTarget.RowCount(Visio.VisSectionIndices.visSectionConnectionPts) - 1

                ReDim Preserve aryPorts(iRow)
                aryPorts(iRow) = 0

                If shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, iRow, Visio.VisCellIndices.visCnnctType).ResultIU = iPointType And iRow > iEnd Then
                    iFirst = 0
                    aryPorts(iRow) = 1
                    iEnd = iRow
                End If

            Next iRow

            ' iStart becomes one past the highest row holding an incoming connect whose ToPart is
            ' above 99. With such connects on rows 2 and 4, iStart ends at 5 in either order; with
            ' none it stays 0.
            For Each cnxLink In shpTarget.FromConnects
                If cnxLink.ToPart > 99 AndAlso cnxLink.ToCell.Row >= iStart Then
                    iStart = cnxLink.ToCell.Row + 1
                End If
            Next cnxLink


        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Finds where shpItem is glued. The first of its connects that lands in the connection-points
    ''' section of a product shape becomes cnx, unless the caller passed one in. The target, the
    ''' start row and the point type come from that connect, and bDownwards follows the target's
    ''' User.NumberDown. Without a suitable connect the user is told and cnx stays Nothing, which
    ''' the callers test.
    ''' </summary>
    Private Sub checkConnections(ByVal shpItem As Visio.Shape, ByRef shpTarget As Visio.Shape, ByRef cnx As Visio.Connect, ByRef iStart As Integer, ByRef iPointType As Integer, ByRef bDownwards As Boolean, ByRef aryPorts() As Integer)
        Dim i As Integer
        Dim shpSource As Visio.Shape
        Dim cnxLink As Visio.Connect

        Try
            iStart = -1

            'Look for a connection from THIS item to another 
            For i = 1 To shpItem.Connects.Count
                If shpItem.Connects(i).ToCell.Section = Visio.VisSectionIndices.visSectionConnectionPts AndAlso IsNicShape(shpItem.Connects(i).ToSheet) Then

                    cnxLink = shpItem.Connects(i)

                    If cnx Is Nothing Then
                        cnx = cnxLink
                    End If

                    'To glue the next connection to the furthest down the page.
                    'i.e. the one in the largest ROW

                    If cnxLink.ToCell.Row < shpItem.Connects(i).ToCell.Row Then
                        cnx = shpItem.Connects(i)
                    End If
                End If

            Next i

            If cnx Is Nothing Then
                MsgBox("Sorry, you must have already glued this " & shpItem.Master.Name & " to a suitable shape!", MsgBoxStyle.Information, Nothing)
                Exit Sub
            End If

            shpTarget = cnx.ToSheet

            If shpTarget.CellExistsU("User.NumberDown", Visio.VisExistsFlags.visExistsAnywhere) Then
                bDownwards = shpTarget.Cells("User.NumberDown").ResultIU <> 0
            End If

            iStart = cnx.ToCell.Row

            iPointType = CInt(cnx.ToSheet.CellsSRC(cnx.ToCell.Section, CShort(iStart), Visio.VisCellIndices.visCnnctType).ResultIU)

            ' In a multi-shape selection, shapes not glued to the target through their first
            ' connect are deselected, so later loops over the selection see only partners on that
            ' target. A 2-D partner records the row of its last connect and a 1-D partner the row
            ' of its first, in selection order.
            If shpItem.Application.ActiveWindow.Selection.Count > 1 Then
                'Here, count how many shapes are actually connected to shpTarget first
                i = 0

                For Each shpSource In shpItem.Application.ActiveWindow.Selection
                    If shpSource IsNot shpItem Then

                        If shpSource.Connects.Count = 0 Then
                            shpItem.Application.ActiveWindow.Select(shpSource, Visio.VisSelectArgs.visDeselect)

                        Else

                            If shpSource.Connects.Item(1).ToSheet IsNot shpTarget Then
                                shpItem.Application.ActiveWindow.Select(shpSource, Visio.VisSelectArgs.visDeselect)

                            Else

                                ReDim Preserve aryPorts(i)

                                If shpSource.OneD = 0 Then
                                    aryPorts(i) = shpSource.Connects.Item(shpSource.Connects.Count).ToCell.Row
                                Else
                                    aryPorts(i) = shpSource.Connects.Item(1).ToCell.Row

                                End If

                                i += 1

                            End If

                        End If

                    End If
                Next shpSource

            End If


        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the selection summarised by name with counts, one line per name in the dictionary's
    ''' enumeration order; for example, three shapes give 2 * PSU and 1 * Fan. A shape's name is the
    ''' result of Prop.ProductDescription when that cell has a non-empty formula, and its master
    ''' name otherwise. Each shape's NameID is added to dicShapes for the callers.
    ''' </summary>
    Private Function getShapeList(ByVal sel As Visio.Selection, ByRef dicShapes As Dictionary(Of String, Visio.Shape)) As String

        Dim strResult As String = "", iIndex As Integer, dicNames As Dictionary(Of String, Integer),
        nameEnum As Dictionary(Of String, Integer).Enumerator, kvpName As KeyValuePair(Of String, Integer)

        Dim itemShape As Visio.Shape, strName As String

        Try

            dicNames = New Dictionary(Of String, Integer)
            iIndex = 0
            For Each itemShape In sel
                iIndex += 1

                If itemShape.CellExistsU("Prop.ProductDescription", Visio.VisExistsFlags.visExistsAnywhere) Then
                    If Len(itemShape.Cells("Prop.ProductDescription").Formula) > 0 Then
                        strName = itemShape.Cells("Prop.ProductDescription").ResultStr("")
                    Else
                        strName = itemShape.Master.Name
                    End If
                Else
                    strName = itemShape.Master.Name
                End If

                dicShapes.Add(itemShape.NameID, itemShape)

                If strResult.Length > 0 Then
                    strResult = strResult & vbNewLine & iIndex.ToString & vbTab & strName
                Else
                    strResult = iIndex.ToString & vbTab & strName
                End If

                If dicNames.ContainsKey(strName) Then
                    dicNames(strName) += 1
                Else
                    dicNames.Add(strName, 1)

                End If
            Next itemShape

            strResult = ""

            nameEnum = dicNames.GetEnumerator
            While nameEnum.MoveNext
                kvpName = nameEnum.Current
                strName = kvpName.Key
                If strResult.Length > 0 Then
                    strResult = strResult & vbNewLine & dicNames(strName).ToString & " * " & strName
                Else
                    strResult = dicNames(strName).ToString & " * " & strName
                End If

            End While

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Measures how far the selection can be repeated from iStart. It first decides the target's
    ''' orientation from two rows, then walks rows in the chosen direction. Usable rows are counted
    ''' in iRemaining and the largest run of skipped rows is kept in iLastSkipped. The walk stops at
    ''' a row that already holds glue, at a row that isValidPoint rejects and ignorePoint does not
    ''' ignore, or when non-matching rows run more than 6 past the last good row.
    ''' </summary>
    Private Sub getConnectionSteps(ByVal shpItem As Visio.Shape, ByVal shpTarget As Visio.Shape, ByVal bDownwards As Boolean, ByVal iStart As Integer, ByVal iPointType As Integer, ByVal dLeft As Double, ByVal dRight As Double, ByVal dBottom As Double, ByVal dTop As Double, ByVal dicShapes As Dictionary(Of String, Visio.Shape), ByRef iStep As Integer, ByRef iSkipped As Integer, ByRef iLastSkipped As Integer, ByRef bSourceIsHorizontal As Boolean, ByRef bTargetIsHorizontal As Boolean, ByRef iRemaining As Integer, ByRef dWidth As Double, ByRef dHeight As Double)
        Dim bUnavailable As Boolean,
        dSourceX, dSourceY As Double,
        iPoint, iLast, iTo, iLastGood As Integer,
        bPointCovered As Boolean
        Dim iClass As Integer

        Try


            iTo = 0
            iLast = 0
            iLastGood = 0
            iPoint = 0
            bPointCovered = False
            dSourceX = 0
            dSourceY = 0
            bUnavailable = False
            iClass = 0

            If Not bDownwards Then
                iStep = 1
                iLast = shpTarget.RowCount(Visio.VisSectionIndices.visSectionConnectionPts) - 1
                iTo = iStart + 1

            Else
                iStep = -1
                iLast = 0
                iTo = iStart - 1

            End If

            iRemaining = 0
            iLastGood = iStart
            iSkipped = 0


            ' Source orientation comes from shpItem itself; width and height are the extents of
            ' shpItem's bounding box.
            bSourceIsHorizontal = IsHorizontal(shpItem)

            'Identify the Measurements of the shape.
            Dim srcLeft As Double = 0, srcRight As Double = 0, srcTop As Double = 0, srcBottom As Double = 0

            shpItem.BoundingBox(CType(Visio.VisBoundingBoxArgs.visBBoxExtents, Short), srcLeft, srcBottom, srcRight, srcTop)

            'Consider the X,Y of the Start Connection of the BASE shape as the X,Y of the Start Connection of the SOURCE shape. 
            dSourceX = shpTarget.Cells("Connections.X" & (iStart + 1).ToString).ResultIU

            dSourceY = shpTarget.Cells("Connections.Y" & (iStart + 1).ToString).ResultIU

            dWidth = (srcRight - srcLeft)
            dHeight = (srcTop - srcBottom)

            If shpTarget.CellExistsU("Connections.C" & (iStart + 1).ToString, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                iClass = 2

            Else
                'Get the ShapeClass for the Starting point of the Target Shape.
                iClass = CInt(shpTarget.Cells("Connections.C" & (iStart + 1).ToString).ResultIU)

            End If

            Dim iOffset As Integer

            ' iOffset selects the comparison row: 2 when the target's Prop.Manufacturer equals the
            ' literal tested below, and 3 otherwise. Example: iStart 4 with iOffset 2 compares row
            ' 4 with Connections.X6, which is zero-based row 5; with iOffset 3 the comparison is
            ' with row 6.
            iOffset = 2
            If shpTarget.CellExistsU("Prop.Manufacturer", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                iOffset = 3

            Else
                If Not shpTarget.Cells("Prop.Manufacturer").ResultStr("") = "Nortavel" Then
                    iOffset = 3

                End If
            End If

            ' If the comparison row does not exist, the method returns with iRemaining still 0,
            ' which AddMore reports as no free ports.
            If shpTarget.CellExistsU("Connections.X" & (iStart + iOffset).ToString, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                Exit Sub

            End If

            ' Equal X to one decimal means the rows stack in a column, so the target is treated as
            ' not horizontal; a different X marks it as horizontal.
            If CDbl(Format(dSourceX, _places)) = CDbl(Format(shpTarget.Cells("Connections.X" & (iStart + iOffset).ToString).ResultIU, _places)) Then
                bTargetIsHorizontal = False
                bUnavailable = True

            Else
                bTargetIsHorizontal = True
                bUnavailable = False

            End If

            For iPoint = iTo To iLast Step iStep

                If Not isValidPoint(shpTarget, iStart, iPoint, bSourceIsHorizontal, bTargetIsHorizontal, dWidth, dHeight) Then
                    If ignorePoint(shpItem, shpTarget, iStart, iPoint, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal) Then
                        bPointCovered = True
                        iSkipped += 1
                        Continue For
                    Else
                        Exit For
                    End If
                End If

                If ignorePoint(shpItem, shpTarget, iStart, iPoint, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal) Then
                    bPointCovered = True
                    iSkipped += 1
                    Continue For ' Skip those points set to "skip" in the manufacturer stencils...

                Else

                    If isPointCovered(shpItem, shpTarget, iStart, iLastGood, iPoint, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, dLeft, dRight, dBottom, dTop) Then
                        bPointCovered = True
                        ' A row covered by the selection's own area adds Height/1.75 plus one
                        ' half, rounded by CInt, which rounds halves to even: a Height of 1.75
                        ' adds CInt(1.5) = 2, and a Height of 3.5 adds CInt(2.5) = 2.
                        iSkipped += CInt(0.5 + ((shpItem.Cells("Height").ResultIU) / 1.75))
                        Continue For ' it's already connected, from a previous run.

                    Else
                        ' Without dicShapes any glue on the row counts, so a row held by any shape
                        ' ends the count.
                        If isAlreadyConnected(shpTarget, iPoint, Nothing) Then 'Occupied
                            iSkipped += 1
                            Exit Sub

                        Else

                            bPointCovered = False

                            If shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, iPoint, Visio.VisCellIndices.visCnnctType).ResultIU = iPointType Then

                                ' A usable row of the point type closes the current skip run, and
                                ' the longest run seen is kept in iLastSkipped.
                                If iLastSkipped < iSkipped Then
                                    iLastSkipped = iSkipped
                                End If
                                iSkipped = 0

                                'Check if the point is already connected to another part of the page.
                                'If so, return
                                If isAlreadyConnected(shpTarget, iPoint, dicShapes) Then
                                    Exit Sub
                                End If

                                ' don't glue this one onto ignored points, i.e "Skip" points
                                If Not ignorePoint(shpItem, shpTarget, iStart, iPoint, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal) Then
                                    iRemaining += 1
                                    iLastGood = iPoint
                                    iSkipped = 0

                                Else
                                    bPointCovered = True
                                    iSkipped += 1

                                End If

                            Else
                                'If it is not a slot, but a U Position then check that the skips do not start to creep
                                ' too far, say - 6...
                                If Not bDownwards Then
                                    ' Upward example: with iLastGood 10 and iSkipped 0, the walk
                                    ' stops at row 17 because 10 + 6 < 17, while row 16 still
                                    ' passes. Going down, the mirror test applies.
                                    If iLastGood + 6 < iPoint - iSkipped Then
                                        iLastSkipped = iSkipped
                                        Exit Sub
                                    End If

                                Else
                                    If iLastGood - 6 > iPoint + iSkipped Then
                                        iLastSkipped = iSkipped
                                        Exit Sub
                                    End If

                                End If
                            End If

                        End If

                    End If
                End If

            Next iPoint

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Decides whether a target row falls inside the area the selection occupies. The row's
    ''' coordinates are shifted back by the distance from iOrigPoint to iLastPoint, adjusted by the
    ''' source height in some branches, converted to page coordinates, and tested strictly inside
    ''' the selection's bounding box. A row that is not on the start row's line (same X for a
    ''' vertical target, same Y for a horizontal one, to one decimal) counts as covered outright.
    ''' </summary>
    Private Function isPointCovered(ByVal shpSource As Visio.Shape, ByVal shpTarget As Visio.Shape, ByVal iOrigPoint As Integer, ByVal iLastPoint As Integer, ByVal iTargetPoint As Integer, ByVal bDownwards As Boolean, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean, ByVal dLeft As Double, ByVal dRight As Double, ByVal dBottom As Double, ByVal dTop As Double) As Boolean

        ' Local switch for debug drawing; while it is False no helper shapes are drawn or deleted.
        Dim sdDrawingHelpersEnabled As Boolean = False
        Dim blnCovered As Boolean
        Dim dSourceHeight As Double
        Dim iOrigX, iOrigY, iLastX, iLastY, iTargetX, iTargetY As Double, iNewX, iNewY As Double
        Dim iCollision As Integer
        Dim iSection As Short
        Dim shpDebug As Visio.Shape
        Dim shpDebug2 As Visio.Shape = Nothing

        shpDebug = Nothing
        iSection = Visio.VisSectionIndices.visSectionConnectionPts

        ' getHeight picks one extent of the selection box according to the source's orientation.
        dSourceHeight = getHeight(shpSource, dLeft, dRight, dBottom, dTop)

        'For debugging...
        If sdDrawingHelpersEnabled Then
            shpDebug = shpSource.ContainingPage.DrawRectangle(dLeft, dBottom, dRight, dTop)
        End If

        iOrigX = shpTarget.CellsSRC(iSection, CShort(iOrigPoint), Visio.VisCellIndices.visCnnctX).ResultIU
        iOrigY = shpTarget.CellsSRC(iSection, CShort(iOrigPoint), Visio.VisCellIndices.visCnnctY).ResultIU

        iLastX = shpTarget.CellsSRC(iSection, CShort(iLastPoint), Visio.VisCellIndices.visCnnctX).ResultIU
        iLastY = shpTarget.CellsSRC(iSection, CShort(iLastPoint), Visio.VisCellIndices.visCnnctY).ResultIU

        iTargetX = shpTarget.CellsSRC(iSection, CShort(iTargetPoint), Visio.VisCellIndices.visCnnctX).ResultIU
        iTargetY = shpTarget.CellsSRC(iSection, CShort(iTargetPoint), Visio.VisCellIndices.visCnnctY).ResultIU

        If Not bDownwards Then
            If bTargetIsHorizontal Then
                If shpSource.OneD = 0 Then
                    ' XYToPage converts the target's local coordinates to page coordinates, so the
                    ' result can be compared with the page-based bounding box.
                    shpTarget.XYToPage(iTargetX - (iLastX - iOrigX), iTargetY - (iLastY - iOrigY) + dSourceHeight - shpSource.Cells("LocPinX").ResultIU, iNewX, iNewY)
                Else
                    shpTarget.XYToPage(iTargetX - (iLastX - iOrigX), iTargetY - (iLastY - iOrigY), iNewX, iNewY)
                End If

            Else
                If shpSource.OneD = 0 Then
                    shpTarget.XYToPage(iTargetX - (iLastX - iOrigX), iTargetY - (iLastY - iOrigY), iNewX, iNewY)
                Else
                    shpTarget.XYToPage(iTargetX - (iLastX - iOrigX), iTargetY - (iLastY - iOrigY), iNewX, iNewY)
                End If
            End If

        Else
            If bTargetIsHorizontal Then
                If shpSource.OneD = 0 Then
                    shpTarget.XYToPage(iTargetX - (iLastX - iOrigX), iTargetY - (iLastY - iOrigY) + dSourceHeight - shpSource.Cells("LocPinX").ResultIU, iNewX, iNewY)

                Else
                    shpTarget.XYToPage(iTargetX - (iLastX - iOrigX), iTargetY - (iLastY - iOrigY) + dSourceHeight, iNewX, iNewY)
                End If
            Else
                shpTarget.XYToPage(iTargetX - (iLastX - iOrigX), iTargetY - (iLastY - iOrigY) + dSourceHeight - shpSource.Cells("LocPinY").ResultIU, iNewX, iNewY)
            End If
        End If


        If Not bTargetIsHorizontal Then
            If sdDrawingHelpersEnabled Then shpDebug2 = shpSource.ContainingPage.DrawLine(0, 0, iNewX, iNewY)

            ' moving up or down...
            If CDbl(Format(iTargetX, _places)) = CDbl(Format(iOrigX, _places)) Then
                ' Example: start X 1.0 and candidate X 1.04 both format as 1.0, so they share a
                ' line. A projected point at (2.0, 5.0) lies inside a box spanning 1.5 to 3.0 and
                ' 4.0 to 6.0, so the row is covered. A point exactly on an edge is outside,
                ' because the tests are strict.
                If (iNewX > dLeft And iNewX < dRight) AndAlso (iNewY > dBottom And iNewY < dTop) Then iCollision = 1

                If iCollision > 0 Then
                    ' if his height + his bottom point < this end point
                    If iTargetY > iLastY + dSourceHeight Then

                    End If

                    ' dont glue me here, this shape is between the two areas
                    blnCovered = True

                End If

            Else
                blnCovered = True

            End If

        Else
            If CDbl(Format(iTargetY, _places)) = CDbl(Format(iOrigY, _places)) Then
                ' point is on same plane

                If sdDrawingHelpersEnabled Then shpDebug2 = shpSource.ContainingPage.DrawLine(0, 0, iNewX, iNewY)

                If (iNewX > dLeft And iNewX < dRight) AndAlso (iNewY > dBottom And iNewY < dTop) Then iCollision = 1

                If iCollision > 0 Then
                    If iTargetY > iLastY + shpSource.Cells("Height").ResultIU Then

                    End If
                    ' dont glue me here, this shape is between the two areas
                    blnCovered = True

                End If

            Else
                If sdDrawingHelpersEnabled Then shpDebug2 = shpSource.ContainingPage.DrawLine(0, 0, iNewX, iNewY)
                blnCovered = True
            End If

        End If

        If sdDrawingHelpersEnabled Then
            shpDebug.Delete()
            If shpDebug2 IsNot Nothing Then shpDebug2.Delete()
        End If

        Return blnCovered

    End Function

    ''' <summary>
    ''' Scans the target's incoming connects for the first one that lands on row iCnxn of the
    ''' connection-points section. Without dicShapes that match means the row is occupied. With
    ''' dicShapes it means occupied only when the glued shape is not in the dictionary, so the
    ''' selection's own shapes do not block their rows. No match returns False, and later matches on
    ''' the same row are not examined.
    ''' </summary>
    Private Function isAlreadyConnected(ByVal shpTarget As Visio.Shape, ByVal iCnxn As Integer, ByVal dicShapes As Dictionary(Of String, Visio.Shape)) As Boolean

        Dim i As Int32

        For i = 1 To shpTarget.FromConnects.Count
            If shpTarget.FromConnects.Item(i).ToCell.Row = iCnxn And shpTarget.FromConnects.Item(i).ToCell.Section = Visio.VisSectionIndices.visSectionConnectionPts Then
                If dicShapes IsNot Nothing Then
                    If dicShapes.ContainsKey(shpTarget.FromConnects.Item(i).FromSheet.NameID) Then
                        Return False
                    Else
                        Return True
                    End If

                Else
                    Return True

                End If

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' A 2-D shape counts as horizontal when it has any rotation and as not horizontal when
    ''' unrotated. The angle is compared at four decimals, so 0.00004 rad gives CInt(0.4) = 0 and
    ''' counts as unrotated. A 1-D shape is horizontal when BeginY and EndY agree to four decimals.
    ''' </summary>
    Public Function IsHorizontal(ByVal shpSource As Visio.Shape) As Boolean
        Dim intAngle As Integer

        If shpSource.OneD = 0 Then
            intAngle = CInt(shpSource.Cells("Angle").ResultIU * 10000)
            If intAngle = 0 Then
                Return False
            Else
                Return True

            End If
        Else
            If CInt(shpSource.Cells("BeginY").ResultIU * 10000) = CInt(shpSource.Cells("EndY").ResultIU * 10000) Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Rejects a row of the start row's type that lies closer to the start than the source's size
    ''' along the target's line, in either direction. Horizontal example: with start X 2.0 and width
    ''' 1.5, a later row at X 3.0 is rejected because 3.0 &lt; 3.5, while one at 3.5 is accepted.
    ''' Rows of another type are accepted. Comparisons use one-decimal rounding.
    ''' </summary>
    Private Function isValidPoint(ByVal shpTarget As Visio.Shape, ByVal iStartPoint As Integer, ByVal iPoint As Integer, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean, ByVal dWidth As Double, ByVal dHeight As Double) As Boolean

        Dim strFormat As String, dOrigX, dOrigY, dTargetX, dTargetY As Double
        Dim iStartSet, iShapeType As Integer

        dOrigX = 0
        dOrigY = 0
        dTargetX = 0
        dTargetY = 0

        iStartSet = 0
        iShapeType = 0
        strFormat = _places

        iStartSet = CType(shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iStartPoint, Short), Visio.VisCellIndices.visCnnctType).ResultIU, Integer)
        iShapeType = CType(shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iPoint, Short), Visio.VisCellIndices.visCnnctType).ResultIU, Integer)

        dOrigX = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iStartPoint), Visio.VisCellIndices.visCnnctX).ResultIU
        dTargetX = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iPoint), Visio.VisCellIndices.visCnnctX).ResultIU

        dOrigY = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iStartPoint), Visio.VisCellIndices.visCnnctY).ResultIU
        dTargetY = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iPoint), Visio.VisCellIndices.visCnnctY).ResultIU

        If bTargetIsHorizontal Then
            If CDbl(Format(dTargetX, strFormat)) < CDbl(Format((dOrigX + dWidth), strFormat)) And iPoint > iStartPoint And iStartSet = iShapeType Then
                Return False
            End If

            If CDbl(Format(dTargetX, strFormat)) > CDbl(Format((dOrigX - dWidth), strFormat)) And iPoint < iStartPoint And iStartSet = iShapeType Then
                Return False
            End If

            Return True
        Else
            If CDbl(Format(dTargetY, strFormat)) < CDbl(Format((dOrigY + dHeight), strFormat)) And iPoint > iStartPoint And iStartSet = iShapeType Then
                Return False
            End If

            If CDbl(Format(dTargetY, strFormat)) > CDbl(Format((dOrigY - dHeight), strFormat)) And iPoint < iStartPoint And iStartSet = iShapeType Then
                Return False
            End If

            Return True
        End If

    End Function

    ''' <summary>
    ''' Rows whose type differs from the start row's are ignored. For a 2-D source with at least two
    ''' connection rows, when the source's first row type matches target row 1's type, a row an odd
    ''' number of rows from the start is kept only if the source's first two rows share an X; other
    ''' 2-D cases are kept. A 1-D source must line up with the start row: same X when it is
    ''' horizontal, same Y otherwise, compared at four decimals.
    ''' </summary>
    Private Function ignorePoint(ByVal shpSource As Visio.Shape, ByVal shpTarget As Visio.Shape, ByVal iOrigPoint As Integer, ByVal iTargetPoint As Integer, ByVal bDownwards As Boolean, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean) As Boolean
        Dim iOrigX, iOrigY, iTargetX, iTargetY As Double, iOriginType As Integer = 0, iTargetType As Integer

        iTargetType = 0

        iOrigX = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iOrigPoint), Visio.VisCellIndices.visCnnctX).ResultIU
        iOrigY = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iOrigPoint), Visio.VisCellIndices.visCnnctY).ResultIU

        iOriginType = CInt(shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iOrigPoint, Short), Visio.VisCellIndices.visCnnctType).ResultIU)

        iTargetX = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iTargetPoint), Visio.VisCellIndices.visCnnctX).ResultIU
        iTargetY = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CShort(iTargetPoint), Visio.VisCellIndices.visCnnctY).ResultIU

        iTargetType = CInt(shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iTargetPoint, Short), Visio.VisCellIndices.visCnnctType).ResultIU)

        If iTargetType <> iOriginType Then
            Return True

        End If

        ' special case for 2* 1U starting slots...
        If shpSource.OneD = 0 Then
            If shpSource.RowCount(Visio.VisSectionIndices.visSectionConnectionPts) > 1 Then
                Dim iPointType As Integer = CInt(shpSource.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, 0, Visio.VisCellIndices.visCnnctType).ResultIU)
                If iPointType = CInt(shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, 1, Visio.VisCellIndices.visCnnctType).ResultIU) And (iTargetPoint - iOrigPoint) Mod 2 <> 0 Then
                    Dim dFirstX As Double
                    ' dFirstX is rounded to one decimal before being scaled by 10000, so this
                    ' comparison is effectively made at one decimal.
                    dFirstX = CDbl(Format(shpSource.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, 0, Visio.VisCellIndices.visCnnctX).ResultIU, _places))
                    If CInt(dFirstX * 10000) = CInt(CDbl(Format(shpSource.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, 1, Visio.VisCellIndices.visCnnctX).ResultIU, _places)) * 10000) Then
                        Return False
                    Else
                        Return True
                    End If

                Else
                    Return False
                End If

            Else
                Return False
            End If

        Else

            If bSourceIsHorizontal Then
                If CInt(iOrigX * 10000) = CInt(iTargetX * 10000) Then
                    Return False
                Else
                    Return True
                End If

            Else
                If CInt(iOrigY * 10000) = CInt(iTargetY * 10000) Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Picks an extent of the given box from the source's orientation: the horizontal extent for an
    ''' unrotated 2-D shape and the vertical extent for a rotated one; the vertical extent for a
    ''' level 1-D shape and the horizontal extent otherwise. Example: an unrotated 2-D shape with
    ''' box left 1 and right 4 gives 3.
    ''' </summary>
    Private Function getHeight(ByVal shpSource As Visio.Shape, ByVal dLeft As Double, ByVal dRight As Double, ByVal dBottom As Double, ByVal dTop As Double) As Double
        Dim dResult As Double

        If shpSource.OneD = 0 Then
            If CInt(shpSource.Cells("Angle").ResultIU * 10000) = 0 Then
                dResult = Math.Abs(dRight - dLeft)
            Else
                dResult = Math.Abs(dTop - dBottom)
            End If
        Else
            If CInt(shpSource.Cells("BeginY").ResultIU * 10000) = CInt(shpSource.Cells("EndY").ResultIU * 10000) Then
                dResult = Math.Abs(dTop - dBottom)
            Else
                dResult = Math.Abs(dRight - dLeft)
            End If
        End If

        Return dResult

    End Function

    ''' <summary>
    ''' For 2-D shapes returns the horizontal extent whatever the angle; for a level 1-D shape the
    ''' horizontal extent, and otherwise the vertical extent.
    ''' </summary>
    Private Function getWidth(ByVal shpSource As Visio.Shape, ByVal dLeft As Double, ByVal dRight As Double, ByVal dBottom As Double, ByVal dTop As Double) As Double
        Dim dResult As Double

        If shpSource.OneD = 0 Then
            If CInt(shpSource.Cells("Angle").ResultIU * 10000) = 0 Then
                dResult = Math.Abs(dRight - dLeft)
            Else
                dResult = Math.Abs(dRight - dLeft)
            End If
        Else
            If CInt(shpSource.Cells("BeginY").ResultIU * 10000) = CInt(shpSource.Cells("EndY").ResultIU * 10000) Then
                dResult = Math.Abs(dRight - dLeft)
            Else
                dResult = Math.Abs(dTop - dBottom)
            End If
        End If

        Return dResult

    End Function

    ''' <summary>
    ''' Returns the distance in rows from iStart to the next row in the direction of travel that has
    ''' the same type and lies on the same line. The line is the same Y for a horizontal target and
    ''' the same X for one that is not.
    ''' </summary>
    Private Function getSkippedPoint(ByVal shpTarget As Visio.Shape, ByVal iStart As Integer, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean, ByVal bDownwards As Boolean) As Integer
        ' Starts at -1, which is returned when the walk has no rows to visit, for example going up
        ' from the last row. When no row matches, cnx holds the last row examined, so the result
        ' is the distance to the end of the range. Upward example: start 4 with the next match at
        ' row 6 gives 6 - 5 + 1 = 2; downward, start 4 with a match at row 1 gives 3 + 1 - 1 = 3.
        ' Coordinates are compared exactly here, without rounding.
        Dim iSkipped As Integer = -1
        Dim cnx As Visio.Cell, dMatch As Double, iFrom As Integer, iIndex As Integer, iPoint As Integer, iTo As Integer

        Dim iSection As Short

        Try
            cnx = Nothing
            iSection = Visio.VisSectionIndices.visSectionConnectionPts

            If bDownwards Then
                iFrom = iStart - 1
                iTo = 0
                iIndex = -1

            Else
                iFrom = iStart + 1
                iTo = shpTarget.RowCount(iSection) - 1
                iIndex = 1

            End If

            If bTargetIsHorizontal Then

                dMatch = shpTarget.CellsSRC(iSection, CType(iStart, Short), Visio.VisCellIndices.visCnnctY).ResultIU

                For iPoint = iFrom To iTo Step iIndex

                    cnx = shpTarget.CellsSRC(iSection, CType(iPoint, Short), Visio.VisCellIndices.visCnnctX)

                    If shpTarget.CellsSRC(iSection, CType(iPoint, Short), Visio.VisCellIndices.visCnnctY).ResultIU = dMatch Then
                        If shpTarget.CellsSRC(iSection, CType(iPoint, Short), Visio.VisCellIndices.visCnnctType).ResultIU = shpTarget.CellsSRC(iSection, CType(iStart, Short), Visio.VisCellIndices.visCnnctType).ResultIU Then
                            Exit For
                        End If
                    End If

                Next iPoint

            Else

                dMatch = shpTarget.CellsSRC(iSection, CType(iStart, Short), Visio.VisCellIndices.visCnnctX).ResultIU

                For iPoint = iFrom To iTo Step iIndex
                    cnx = shpTarget.CellsSRC(iSection, CType(iPoint, Short), Visio.VisCellIndices.visCnnctY)

                    If shpTarget.CellsSRC(iSection, CType(iPoint, Short), Visio.VisCellIndices.visCnnctX).ResultIU = dMatch Then
                        If shpTarget.CellsSRC(iSection, CType(iPoint, Short), Visio.VisCellIndices.visCnnctType).ResultIU = shpTarget.CellsSRC(iSection, CType(iStart, Short), Visio.VisCellIndices.visCnnctType).ResultIU Then
                            Exit For
                        End If
                    End If

                Next iPoint

            End If

            If cnx IsNot Nothing Then
                If bDownwards Then
                    iSkipped = iFrom + 1 - cnx.Row
                Else
                    iSkipped = cnx.Row - iFrom + 1
                End If
            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

        End Try

        Return iSkipped

    End Function

    ''' <summary>
    ''' Moves the selection onto target row iPort when that row exists and has type iPointType.
    ''' shpItem goes through movePoint, and each other selected shape goes to its original offset
    ''' from iStart, indexed through aryPorts in selection order as in connectItems.
    ''' </summary>
    Private Sub moveItems(ByVal shpItem As Visio.Shape, ByVal shpTarget As Visio.Shape, ByVal sel As Visio.Selection, ByVal iPort As Integer, ByVal iTo As Integer, ByVal iStep As Integer, ByVal iLastGoodPort As Integer, ByVal iStart As Integer, ByVal iPointType As Integer, ByVal bDownwards As Boolean, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean, ByRef aryPorts() As Integer, ByVal dicShapes As Dictionary(Of String, Visio.Shape))
        Dim iPrev As Integer, iSkip As Integer, iLoop As Integer, iPort2 As Integer, iSkipped As Integer, shpSel As Visio.Shape

        Try
            If shpTarget.CellsSRCExists(Visio.VisSectionIndices.visSectionConnectionPts, CType(iPort, Short), Visio.VisCellIndices.visCnnctX, 0) <> 0 Then

                ' see if his space is free
                If shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iPort, Short), Visio.VisCellIndices.visCnnctType).ResultIU = iPointType Then

                    movePoint(shpItem, shpTarget, iPort, iStart, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, iPointType, iLastGoodPort, iSkipped, dicShapes)

                    iLoop = 0
                    For Each shpSel In sel

                        If shpSel IsNot shpItem Then
                            iPort2 = iPort + aryPorts(iLoop) - iStart

                            movePoint(shpSel, shpTarget, iPort2, iStart, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal, iPointType, iPrev, iSkip, dicShapes)

                            iLoop += 1

                        End If
                    Next shpSel
                End If
            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)

            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Works like connectPoint for a single shape. The row must exist, have a zero D cell and type
    ''' iPointType, be free of shapes outside dicShapes, and pass ignorePoint. Only shpItem is
    ''' glued, and the window selection is not changed here.
    ''' </summary>
    Private Sub movePoint(ByVal shpItem As Visio.Shape, ByVal shpTarget As Visio.Shape, ByVal iPort As Integer, ByVal iStart As Integer, ByVal bDownwards As Boolean, ByVal bSourceIsHorizontal As Boolean, ByVal bTargetIsHorizontal As Boolean, ByVal iPointType As Integer, ByRef iLastGoodPort As Integer, ByRef iSkipped As Integer, ByVal dicShapes As Dictionary(Of String, Visio.Shape))
        Dim theCnx2 As Visio.Cell

        Try
            If shpTarget.RowExists(Visio.VisSectionIndices.visSectionConnectionPts, CType(iPort, Short), False) = 0 Then Exit Sub

            theCnx2 = shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iPort, Short), Visio.VisCellIndices.visCnnctD)
            If theCnx2.ResultIU = 0 Then
                If shpTarget.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iPort, Short), Visio.VisCellIndices.visCnnctType).ResultIU = iPointType Then
                    ' check if there is not already a connection glued here...
                    If isAlreadyConnected(shpTarget, iPort, dicShapes) Then Exit Sub

                    ' don't glue this one onto ignored points
                    If Not ignorePoint(shpItem, shpTarget, iStart, iPort, bDownwards, bSourceIsHorizontal, bTargetIsHorizontal) Then

                        If shpItem.OneD = 0 Then
                            shpItem.Cells("Connections.X1").GlueTo(shpTarget.Cells("Connections.X" & iPort + 1))
                        Else
                            shpItem.Cells("BeginX").GlueTo(shpTarget.Cells("Connections.X" & iPort + 1))
                            shpItem.Cells("EndX").GlueTo(getEndPoint(shpTarget.Cells("Connections.X" & iPort + 1)))
                        End If

                        iLastGoodPort = iPort
                        iSkipped = 0
                    End If
                End If
            End If

        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns the X cell of the first later row whose Y exactly equals that of celIn's row; this
    ''' is the end point a 1-D shape spans to. Example: rows 4, 5 and 6 at Y 2.0, 2.5 and 2.0 give
    ''' row 6 for row 4. With no match the last row examined is returned, and when celIn is on the
    ''' last row the result is Nothing.
    ''' </summary>
    Private Function getEndPoint(ByVal celIn As Visio.Cell) As Visio.Cell
        Dim iRow, iCount As Integer
        Dim cnxRet As Visio.Cell = Nothing
        Dim iBaseY As Double

        iRow = celIn.Row

        iBaseY = celIn.Shape.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iRow, Short), Visio.VisCellIndices.visCnnctY).ResultIU

        For iCount = iRow + 1 To celIn.Shape.RowCount(Visio.VisSectionIndices.visSectionConnectionPts) - 1
            cnxRet = celIn.Shape.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iCount, Short), Visio.VisCellIndices.visCnnctX)

            If cnxRet.Shape.CellsSRC(Visio.VisSectionIndices.visSectionConnectionPts, CType(iCount, Short), Visio.VisCellIndices.visCnnctY).ResultIU = iBaseY Then
                Exit For
            End If
        Next

        Return cnxRet

    End Function

    ''' <summary>
    ''' A shape counts as a product shape when it has a Prop.ProductLine cell; a Nothing shape gives
    ''' False.
    ''' </summary>
    Public Function IsNicShape(ByVal shp As Visio.Shape) As Boolean


        If shp Is Nothing Then
            Return False
        End If


        If shp.CellExistsU("Prop.ProductLine", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' True when User.ShapeClass exists and evaluates to 7.
    ''' </summary>
    Public Function IsVNEShape(ByVal shp As Visio.Shape) As Boolean

        If shp.CellExistsU("User.ShapeClass", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
            Return False
        Else
            If shp.Cells("User.ShapeClass").ResultIU = 7 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Acts only when the document sheet already has User.Country. It then writes the default
    ''' country from the application settings into that cell as a string formula and raises
    ''' CountryChanged. Errors are swallowed.
    ''' </summary>
    Public Sub SetCountry()
        Try
            If Me.visioDocument.DocumentSheet.CellExistsU("User.Country", Visio.VisExistsFlags.visExistsAnywhere) Then
                'Don't do the Country selection screen anymore

                Dim theCountry As String = My.Settings.DefaultCountry
                Me.visioDocument.DocumentSheet.Cells("User.Country").FormulaU = "=""" & theCountry & """"

                RaiseEvent CountryChanged()
            End If

        Catch ex As System.Exception
            ' do nothing...
        End Try

    End Sub

    ''' <summary>
    ''' Forwards a search to the panel; without a panel the call does nothing.
    ''' </summary>
    Public Sub FilterAnchorBar(ByVal what As Int32, ByVal criteria As String)

        If Me.theAnchorBar IsNot Nothing Then
            Me.theAnchorBar.FilterSearch(what, criteria)
        End If

    End Sub

    ''' <summary>
    ''' Creates a new panel bound to this drawing and shows its window. An existing panel is not
    ''' disposed here; ToggleExplorerWindow disposes the old one before calling this again.
    ''' </summary>
    Public Sub OpenAnchorBar()

        Me.theAnchorBar = New nicAnchorBar(Me)
        Me.theAnchorWindow = theAnchorBar.ShowAnchorBar(visioApplication)

        Me.theAnchorWindow.Visible = True

    End Sub

    ''' <summary>
    ''' Without a panel, re-registers events (AddAdviseEvents adds only the missing ones) and opens
    ''' a panel. With a panel, it looks through this document's windows for a child window with the
    ''' explorer caption. If one is found, theAnchorWindow's visibility is flipped; if not, the old
    ''' panel is disposed and a new one opened.
    ''' </summary>
    Public Sub ToggleExplorerWindow()
        If Me.theAnchorBar Is Nothing Then
            Me.AddAdviseEvents()
            Me.OpenAnchorBar()
        Else
            Dim bOpen As Boolean = False
            Dim bVisible As Boolean = False

            For Each win1 As Visio.Window In Me.visioApplication.Windows
                If win1.Document Is Me.visioDocument Then
                    For Each win2 As Visio.Window In win1.Windows
                        If win2.Caption = "MineRo Explorer" Then
                            bOpen = True
                            bVisible = win2.Visible

                        End If
                    Next win2

                End If

            Next win1

            If bOpen Then
                Me.theAnchorWindow.Visible = Not (Me.theAnchorWindow.Visible)
            Else
                Me.theAnchorBar.Dispose()
                Me.OpenAnchorBar()
            End If


        End If
    End Sub

    ''' <summary>
    ''' True only when a child window with the explorer caption exists under one of this document's
    ''' windows and is visible; the first matching window decides.
    ''' </summary>
    Public Function IsExplorerWindowOpen() As Boolean

        For Each win1 As Visio.Window In Me.visioApplication.Windows
            If win1.Document Is Me.visioDocument Then
                For Each win2 As Visio.Window In win1.Windows
                    If win2.Caption = "MineRo Explorer" Then
                        Return win2.Visible
                    End If
                Next win2

            End If
        Next win1

        Return False

    End Function

    ''' <summary>
    ''' Initialised to False in the constructor. CollectItems and GetStencilNames stop early while
    ''' it is True.
    ''' </summary>
    Private _IsClosing As Boolean
    Public Property IsClosing() As Boolean
        Get
            Return _IsClosing
        End Get
        Set(ByVal value As Boolean)
            _IsClosing = value
        End Set
    End Property

#Region "IDisposable Support"
    Private disposed As Boolean

    ''' <summary>
    ''' Runs the full cleanup, then tells the garbage collector not to finalise this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With disposing True, the event registrations are removed and the panel is disposed. The
    ''' document and application references are released on either path and set to Nothing. The
    ''' disposed flag turns later calls into no-ops.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then
            If disposing Then
                ' Event registrations are removed first, so events stop arriving before the panel
                ' is disposed.
                Me.unAdviseEvents()

                If Me.theAnchorBar IsNot Nothing Then
                    Me.theAnchorBar.Dispose()
                    Me.theAnchorBar = Nothing
                End If

            End If

            If (Me.visioDocument IsNot Nothing) Then
                If Marshal.IsComObject(Me.visioDocument) Then Marshal.ReleaseComObject(Me.visioDocument)
                Me.visioDocument = Nothing
            End If

            If (Me.visioApplication IsNot Nothing) Then
                If Marshal.IsComObject(Me.visioApplication) Then Marshal.ReleaseComObject(Me.visioApplication)
                Me.visioApplication = Nothing
            End If

        End If

        Me.disposed = True
    End Sub


#End Region


End Class
