' Receives Visio events through the COM IVisEventProc interface and forwards them to per-document
' nicDrawing objects held in a table keyed by Visio.Document. VisEventProc sorts events by code:
' selection, window and document events go to the drawing of the affected document, and marker
' events go to handleMarkerEvent. handleMarkerEvent parses a slash-separated name=value context
' and dispatches by command number, either to document setup or to drawing operations on a shape
' found by document, page and shape. The first registered drawing triggers addAdviseEvents, and
' closing a document once the table is empty triggers unAdviseEvents, so the subscriptions follow
' the table's count. Dispose removes the subscriptions and disposes every drawing.
Imports System.Windows.Forms

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Visio

''' <summary>
''' addAdviseEvents passes this object to EventList.AddAdvise as the sink, and Visio then calls
''' VisEventProc on it through COM. ComVisible(True) exposes the class and its IVisEventProc
''' implementation to COM for that call.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class ApplicationEventSink
    Implements IDisposable
    Implements Visio.IVisEventProc

    Private thisAddinActive As Boolean
    Private visioApplication As Visio.Application
    Private menuCreated As Boolean

    ''' <summary>
    ''' Maps each Visio.Document to the nicDrawing created for it. handleDocumentCreatedEvent and
    ''' handleDocumentOpenedEvent add entries, handleDocumentClosed removes them and Dispose clears
    ''' the table. The count also drives the event subscriptions: when an open leaves exactly one
    ''' entry, addAdviseEvents runs, and when a close leaves zero entries, unAdviseEvents runs.
    ''' </summary>
    Private documentDrawingHash As New Hashtable

    ''' <summary>
    ''' Specifically designed for Visio events
    ''' </summary>
    ''' <param name="nEventCode">Visio event code</param>
    ''' <param name="pSourceObj"></param>
    ''' <param name="nEventID">Visio event identifier</param>
    ''' <param name="nEventSeqNum">Visio event sequence number</param>
    ''' <param name="pSubjectObj">The target UI or object for custom event.</param>
    ''' <param name="vMoreInfo">Custom additional information.</param>
    ''' <returns>Always returns False, so that other listeners and the core
    '''    Visio handling of the event still get notified.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object Implements IVisEventProc.VisEventProc

        Dim activeWindow As Visio.Window
        Dim theSelection As Visio.Selection
        Dim aDrawing As nicDrawing
        Dim theDocument As Visio.Document

        Try
            ' Events raised while Visio is undoing or redoing are not dispatched at all. The
            ' method returns False at once, the same value it returns after handling an event.
            If visioApplication.IsUndoingOrRedoing Then

                Return False

            End If

            ' Visio event codes are the sum of an object code and an action code, so sums such as
            ' visEvtApp + visEvtBeforeQuit are the same values that addAdviseEvents registers with
            ' AddAdvise. The literal codes 903 and &H8001S likewise match the literals passed to
            ' AddAdvise there.
            Select Case nEventCode

                ' The before-quit event is only recorded through IsQuiting. Nothing here cancels
                ' or alters the quit itself.
                Case Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtBeforeQuit
                    Console.Write("Closing Visio")
                    IsQuiting = True
                Case 903
                    theSelection = pSubjectObj
                    aDrawing = GetDrawing(theSelection.Document)

                Case Visio.VisEventCodes.visEvtCodeBefWinSelDel
                    ' Only a Visio.Selection subject is forwarded. Any other subject object falls
                    ' through this case without error.
                    If TypeOf pSubjectObj Is Visio.Selection Then
                        theSelection = pSubjectObj
                        aDrawing = GetDrawing(theSelection.Document)
                        ' A selection in a document that has no registered drawing is ignored,
                        ' because GetDrawing returns Nothing for that document.
                        If Not aDrawing Is Nothing Then
                            aDrawing.HandleBeforeWindowSelDelete(theSelection)
                        End If
                    End If

                Case Visio.VisEventCodes.visEvtCodeWinSelChange
                    ' For a selection change the subject is the window, not the selection, so the
                    ' selection is read from the window and then mapped to its document's drawing.
                    activeWindow = pSubjectObj
                    theSelection = activeWindow.Selection
                    aDrawing = GetDrawing(theSelection.Document)
                    If Not aDrawing Is Nothing Then
                        aDrawing.HandleSelectionChanged(theSelection)
                    End If

                Case Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtMarker
                    ' Marker events carry no subject for this code. The source object, the
                    ' application, is handed on, and handleMarkerEvent reads the event context
                    ' from it.
                    handleMarkerEvent(pSourceObj)
                Case Visio.VisEventCodes.visEvtCodeBefSelDel
                    theSelection = pSubjectObj
                    aDrawing = GetDrawing(theSelection.Document)
                    If Not aDrawing Is Nothing Then
                        aDrawing.HandleBeforeSelectionDelete(theSelection)
                    End If

                ' Window activation and window modification both end in handleWindowActivated,
                ' with the window as the subject.
                Case Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtWinActivate
                    activeWindow = pSubjectObj
                    handleWindowActivated(activeWindow)

                Case Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtWindow
                    activeWindow = pSubjectObj
                    handleWindowActivated(activeWindow)

                Case Visio.VisEventCodes.visEvtCodeWinPageTurn
                    activeWindow = pSubjectObj
                    handlePageTurned(activeWindow)

                Case Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtWindow
                    activeWindow = pSubjectObj
                    handleWindowClosed(activeWindow)

                Case &H8001S
                    activeWindow = pSubjectObj
                    handleWindowOpened(activeWindow)

                ' Deleting a document releases that document's drawing, and it can also
                ' unsubscribe all events when no drawings remain; see handleDocumentClosed.
                Case Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtDoc
                    theDocument = pSubjectObj
                    handleDocumentClosed(theDocument)

                ' Raised when Visio's event queue has emptied. Every registered drawing is then
                ' given a chance to do deferred work.
                Case Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtNonePending
                    handleNonePending()

            End Select

        Catch appEx As System.ApplicationException

        Catch comEx As System.Runtime.InteropServices.COMException

        End Try

        ' This line is reached after normal handling and after a swallowed ApplicationException or
        ' COMException. Any other exception type leaves the method uncaught before this point.
        Return False

    End Function
    ''' <summary>
    ''' This function parses a URL-style string into key-value pairs.
    ''' Absolutely no error checking is implemented.  Bad URL strings
    ''' *could* throw exceptions.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Private Function parseMarkerEventContext(ByVal context As String) As Hashtable

        Dim aSegment As String
        Dim nameValue() As String
        Dim contextSegments() As String
        Dim hashTable As New Hashtable
        Dim index As Integer

        ' Purge trouble-causing strings.

        If context Is Nothing Then
            context = ""
        End If

        ' For example, "/solution=abc /cmd=2" splits on the slash into "", "solution=abc " and
        ' "cmd=2". The empty piece is skipped, and the other two give solution -> abc and cmd ->
        ' 2. Only the whole segment is trimmed, so "a = b" yields the key "a " and the value " b".
        contextSegments = context.Trim.Split("/".ToCharArray)

        For index = 0 To contextSegments.Length - 1
            aSegment = contextSegments(index).Trim
            If aSegment.Length > 0 Then
                nameValue = aSegment.Split("=".ToCharArray)
                ' A segment with no "=", or with more than one, such as "a=b=c", is dropped
                ' silently. A key that appears twice makes Hashtable.Add throw ArgumentException,
                ' and that exception reaches the caller.
                If nameValue.Length = 2 Then
                    hashTable.Add(nameValue(0), nameValue(1))
                End If
            End If
        Next

        ' Values are returned as strings, and callers convert them to Int16 or Integer themselves.
        ' A Nothing context is turned into an empty string above and produces an empty table.
        Return hashTable

    End Function

    Private Sub addCustomMenu()

        If visioApplication.TypelibMajorVersion > 4 Or (visioApplication.TypelibMajorVersion < 5 And visioApplication.TypelibMinorVersion > 12) Then
        End If

    End Sub
    Private Sub deleteCustomMenu()

        If visioApplication.TypelibMajorVersion > 4 Or (visioApplication.TypelibMajorVersion < 5 And visioApplication.TypelibMinorVersion > 12) Then
        End If

    End Sub

    ''' <summary>
    ''' Returns the nicAnchorBar of the drawing that belongs to the given document.
    ''' </summary>  
    Public Function GetAnchorBar(ByVal theDocument As Visio.Document) As nicAnchorBar

        Dim aDrawing As nicDrawing = Nothing

        ' Initially zero the drawing object variable 

        GetAnchorBar = Nothing

        ' The document passed to this event-handler is nothing.

        If theDocument Is Nothing Then

            Exit Function

        End If

        ' The lookup goes through GetDrawing, so a document without a registered drawing yields
        ' Nothing, just as a Nothing document does. Callers must check the result before using it.
        aDrawing = GetDrawing(theDocument)
        If Not aDrawing Is Nothing Then
            GetAnchorBar = aDrawing.AnchorBar()
        Else
            GetAnchorBar = Nothing
        End If

    End Function

    ''' <summary>
    ''' Looks the document up in documentDrawingHash. It returns Nothing for a Nothing document and
    ''' for a document that was never registered or was already removed by handleDocumentClosed.
    ''' Every caller in this class tests the result before use.
    ''' </summary>
    Public Function GetDrawing(ByVal theDocument As Visio.Document) As nicDrawing
        Dim aDrawing As nicDrawing = Nothing

        ' The document passed to this event-handler is nothing.
        If theDocument Is Nothing Then
            ' Hashtable rejects a Nothing key with ArgumentNullException, so a Nothing document
            ' has to be answered here, before ContainsKey runs.
            Return Nothing
        End If

        If documentDrawingHash.ContainsKey(theDocument) Then
            aDrawing = DirectCast(documentDrawingHash.Item(theDocument), nicDrawing)
        End If

        Return aDrawing
    End Function

    Private Sub handleDocumentClosed(ByVal closedDocument As Visio.Document)

        Dim aDrawing As nicDrawing

        If closedDocument Is Nothing Then

            ' Bail out if document is nothing.

            Exit Sub

        End If

        ' A document closed without ever being registered gets no drawing back, and only the count
        ' check below applies to it.
        aDrawing = GetDrawing(closedDocument)

        If Not aDrawing Is Nothing Then
            ' IsClosing is set before Dispose runs. The entry stays in the table until Dispose
            ' returns and is removed only when a drawing existed.
            aDrawing.IsClosing = True
            aDrawing.Dispose()
            documentDrawingHash.Remove(closedDocument)
        End If

        ' This check runs even when the closed document had no drawing. unAdviseEvents skips any
        ' event field that is already Nothing, so running it again while nothing is subscribed has
        ' no effect.
        If documentDrawingHash.Count = 0 Then

            ' No more drawings: stop listening to the Visio events.

            unAdviseEvents()

            ' Delete the custom menu.

            deleteCustomMenu()

        End If

    End Sub

    ''' <summary>
    ''' Handles a marker command that reports a new document. It registers a drawing for the
    ''' document at the given Documents index, deletes a single marked text shape from the active
    ''' page when one is found, and then runs handleDocumentOpenedEvent with the same index, so the
    ''' subscription and menu steps are shared with plain opens.
    ''' </summary>
    Private Sub handleDocumentCreatedEvent(ByVal documentID As Integer)

        Dim visioDocument As Visio.Document
        Dim visioPage As Visio.Page
        Dim visibleShape As Visio.Shape
        Dim visibleShapes As Visio.Shapes
        Dim shapeCell As Visio.Cell
        Dim doWelcomeDialog As Boolean = False
        Dim originalUndoEnabledSetting As Boolean
        Dim showWelcome As Boolean = False

        Try

            visioDocument = visioApplication.Documents.Item(documentID)
            visioPage = visioApplication.ActivePage
            ' The current undo setting is read before undo is turned off, and the Finally block
            ' writes it back. As a result, the shape deletion below happens with undo disabled,
            ' and the previous setting returns even when a later step throws.
            originalUndoEnabledSetting = visioApplication.UndoEnabled
            visioApplication.UndoEnabled = False

            ' A drawing may already exist for a document registered earlier. Only a missing one is
            ' created and added, which keeps Hashtable.Add from throwing on a duplicate key.
            Dim aDrawing As nicDrawing = GetDrawing(visioDocument)
            If (aDrawing Is Nothing) Then

                aDrawing = New nicDrawing(visioDocument)

                documentDrawingHash.Add(visioDocument, aDrawing)


            End If

            If Not (visioPage Is Nothing) Then

                visibleShapes = visioPage.Shapes

                ' Only an empty page or a page holding exactly one shape is examined. With two or
                ' more shapes, doWelcomeDialog stays False.
                Select Case (visibleShapes.Count)

                    Case 0

                        doWelcomeDialog = True

                    Case 1

                        ' In the case of a single shape, we really want to swallow
                        ' the event if it is the "Welcome to Visio" dialog or "Copy
                        ' me to begin" text on the template.  Otherwise, the Welcome
                        ' dialog will block the event until it is dismissed, and nobody
                        ' wants that!

                        visibleShape = visibleShapes.Item(1)

                        ' The single shape counts only if it has a User.InfoText cell whose
                        ' integer result is 1. In that case the shape is deleted and
                        ' doWelcomeDialog is set. A shape without the cell, or with any other
                        ' value, is left in place.
                        If visibleShape.CellExistsU("User.InfoText", -1) Then

                            shapeCell = visibleShape.CellsU("User.InfoText")

                            If shapeCell.ResultIU = 1 Then

                                doWelcomeDialog = True

                                'in dem blank dokument ist der text da, im template aber nicht
                                'Only in case the template comes up with the text (blank document) the welcome dialog should start 
                                'otherwise the failed dialog automation will block your Visio
                                visibleShape.Delete()

                            End If

                        End If

                End Select

            End If

            ' showWelcome becomes True only when doWelcomeDialog is set and Visio's AlertResponse
            ' is exactly 1. An AlertResponse of 0 or any other value leaves it False.
            If doWelcomeDialog Then
                If visioApplication.AlertResponse <> 0 Then
                    If visioApplication.AlertResponse = 1 Then
                        showWelcome = True
                    End If
                End If
            Else
                showWelcome = False
            End If

            If showWelcome Then
                aDrawing.ExcludeEvents(True)
                aDrawing.ExcludeEvents(False)
            End If

            ' Open the document
            handleDocumentOpenedEvent(documentID)

        Catch visioEx As System.ApplicationException

            ' Only ApplicationException and COMException are logged and shown here. Other
            ' exceptions pass to the caller, where handleMarkerEvent's DOCUMENT_CREATED case
            ' catches them. In every case the Finally block restores the undo setting.
            Common.LogException(visioEx)
            Common.DisplayException(visioApplication, visioEx)

        Catch comEx As System.Runtime.InteropServices.COMException

            Common.LogException(comEx)
            Common.DisplayException(visioApplication, comEx)

        Finally

            visioApplication.UndoEnabled = originalUndoEnabledSetting

        End Try

    End Sub

    ''' <summary>
    ''' Registers a drawing for the document at the given Documents index if none exists yet. When
    ''' that leaves a single entry in the table, it subscribes to the application events, and then
    ''' it calls addCustomMenu. Every exception is logged and shown here rather than passed on, so
    ''' callers never see a failure from this method.
    ''' </summary>
    Private Sub handleDocumentOpenedEvent(ByVal documentID As Integer)

        Try

            Dim visioDocument As Visio.Document = visioApplication.Documents.Item(documentID)


            Dim aDrawing As nicDrawing = GetDrawing(visioDocument)
            If (aDrawing Is Nothing) Then

                aDrawing = New nicDrawing(visioDocument)

                documentDrawingHash.Add(visioDocument, aDrawing)

            Else

                If Not aDrawing.AnchorBar Is Nothing AndAlso aDrawing.AnchorBar.tvwSelector.GetNodeCount(False) > 0 Then

                End If

            End If

            ' A count of 1 means this call has just made, or found, the only registered drawing.
            ' Later documents raise the count above one and skip the call, relying on the
            ' subscriptions already made. addAdviseEvents also skips any event field that is
            ' already set, so an extra call adds no duplicates.
            If documentDrawingHash.Count = 1 Then

                ' If currently no documents Then advise events
                addAdviseEvents()

            End If

            addCustomMenu()

        Catch exc As Exception

            Common.LogException(exc)
            Common.DisplayException(visioApplication, exc)

        End Try

    End Sub
    ''' <summary>
    ''' Reads the context string of the current marker event and keeps it only if its solution key
    ''' matches the expected solution name. It then dispatches on the numeric cmd key against the
    ''' constants below. Each command has its own Try, so a failure in one command is logged and
    ''' shown there and does not reach the outer handler.
    ''' </summary>
    Private Sub handleMarkerEvent(ByVal source As Object)

        ' These are the command numbers as they appear in the cmd value of a marker context.
        ' DOCUMENT_OPENED is also written into the context strings that this handler queues on
        ' documents itself.
        Const CONFIGURE_EVENT As Short = 101
        Const SET_COUNTRY As Short = 61

        Const ACTIVATE_CUSTOMER_HERO As Short = 13
        Const ACTIVATE_CABINET_HERO As Short = 14

        Const ADD_MORE_SHAPE As Short = 41
        Const ADD_PRODUCTS_TO_SHAPE As Short = 45
        Const SELECT_PRODUCTS_FROM_SHAPE As Short = 44
        Const REMOVE_SHAPE_FROM_VIEW As Short = 43
        Const SHOW_SHAPE_CONNECTIONS As Short = 21

        Const MOVE_SHAPE As Short = 31

        Const DOCUMENT_CREATED As Short = 1
        Const DOCUMENT_OPENED As Short = 2
        Const DOCUMENT_CREATED_ADVISORY As Short = 3

        Const BEGIN_EXCLUDE_RANGE As Short = 5
        Const END_EXCLUDE_RANGE As Short = 6

        Dim currentVisioApplication As Visio.Application = Nothing
        Dim eventContext As String
        Dim drawing As nicDrawing = Nothing
        Dim anchorBar As nicAnchorBar = Nothing
        Dim params As Hashtable
        Dim docId As Integer

        Dim pageId As Integer
        Dim theDocument As Visio.Document = Nothing
        Dim thePage As Visio.Page = Nothing
        Dim theItem As Visio.Shape = Nothing

        Try

            currentVisioApplication = source

            ' With no active document the event is dropped before its context is read, including
            ' the document commands.
            If currentVisioApplication.ActiveDocument Is Nothing Then

                Exit Sub

            End If

            ' drawing belongs to the active document, which is not necessarily the document named
            ' by the doc parameter. Most commands below do nothing when it is Nothing.
            drawing = GetDrawing(currentVisioApplication.ActiveDocument)

            ' This event handler gets all marker events, but we only care about the ones
            ' sent by the NortavelIC solution.

            eventContext = currentVisioApplication.EventInfo(0)

            ' EventInfo(0) returns the context string of the most recently fired event, which is
            ' the marker event being handled here.
            params = parseMarkerEventContext(eventContext)

            ' A context without a solution key does not match this comparison, so such an event is
            ' ignored.
            If CStr(params.Item("solution")) = "NortavelIC" Then

                ' A missing cmd key converts to 0, which matches no case. A cmd value that is not
                ' a number makes CType throw, and the outer Catch logs and shows that.
                Select Case CType(params.Item("cmd"), Int16)

                    Case CONFIGURE_EVENT

                        Try
                            ' This branch runs only when the active document has no drawing yet.
                            If (drawing Is Nothing) Then

                                ' The doc value is used as an index into Documents through Item.
                                docId = CInt(params("doc"))
                                theDocument = visioApplication.Documents.Item(docId)

                                ' Adds a document-open event to the document's own EventList. With
                                ' action 1 it runs Visio's QueueMarkerEvent add-on with a context
                                ' carrying the solution tag and cmd=2, so later opens of that
                                ' document come back into this handler. The document is then
                                ' registered at once.
                                theDocument.EventList.Add(Visio.VisEventCodes.visEvtCodeDocOpen, 1, "QueueMarkerEvent", "/solution=NortavelIC" + " /cmd=" + CStr(DOCUMENT_OPENED))

                                handleDocumentOpenedEvent(docId)
                            End If

                        Catch exc As Exception
                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case SET_COUNTRY
                        Try

                            ' SetCountry acts on the active document's drawing, and the doc
                            ' parameter is not read for this command.
                            If Not drawing Is Nothing Then

                                drawing.SetCountry()

                            End If

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case ADD_MORE_SHAPE

                        Try
                            Dim shapeDocId As Integer
                            Dim shapePageId As Integer
                            Dim shapeId As String
                            Dim shapeDocument As Visio.Document
                            Dim shapePage As Visio.Page
                            Dim targetShape As Visio.Shape

                            ' The target shape is resolved in three steps: the doc value as a
                            ' Documents index, the page value through Pages.ItemU, and the shape
                            ' value as a string through Shapes.ItemU. A value that cannot be
                            ' converted to Integer, or a lookup that finds nothing, throws, and
                            ' the local Catch logs and shows it. The shape may be in any open
                            ' document, but the active document's drawing performs the operation.
                            If Not drawing Is Nothing Then
                                shapeDocId = params("doc")
                                shapePageId = params("page")
                                shapeId = params("shape")

                                shapeDocument = visioApplication.Documents(shapeDocId)
                                shapePage = shapeDocument.Pages.ItemU(shapePageId)
                                targetShape = shapePage.Shapes.ItemU(shapeId)

                                drawing.AddMore(targetShape)
                            End If

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case ADD_PRODUCTS_TO_SHAPE

                        Try
                            Dim shapeDocId As Integer
                            Dim shapePageId As Integer
                            Dim shapeId As String
                            Dim shapeDocument As Visio.Document
                            Dim shapePage As Visio.Page
                            Dim targetShape As Visio.Shape

                            If Not drawing Is Nothing Then

                                shapeDocId = params("doc")
                                shapePageId = params("page")
                                shapeId = params("shape")

                                shapeDocument = visioApplication.Documents(shapeDocId)
                                shapePage = shapeDocument.Pages.ItemU(shapePageId)
                                targetShape = shapePage.Shapes.ItemU(shapeId)

                                ' Products are added only when an args key is present. Its string
                                ' value is passed unchanged to AddProductsToItem.
                                If (params.ContainsKey("args")) Then
                                    drawing.AddProductsToItem(targetShape, params("args"))
                                End If

                            End If

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)

                        End Try

                    Case SELECT_PRODUCTS_FROM_SHAPE

                        Try
                            Dim shapeDocId As Integer
                            Dim shapePageId As Integer
                            Dim shapeId As String
                            Dim shapeDocument As Visio.Document
                            Dim shapePage As Visio.Page
                            Dim targetShape As Visio.Shape

                            If Not drawing Is Nothing Then

                                shapeDocId = params("doc")
                                shapePageId = params("page")
                                shapeId = params("shape")

                                shapeDocument = visioApplication.Documents(shapeDocId)
                                shapePage = shapeDocument.Pages.ItemU(shapePageId)
                                targetShape = shapePage.Shapes.ItemU(shapeId)

                            End If

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)

                        End Try

                    Case REMOVE_SHAPE_FROM_VIEW

                        Try
                            Dim shapeDocId As Integer
                            Dim shapePageId As Integer
                            Dim shapeId As String
                            Dim shapeDocument As Visio.Document
                            Dim shapePage As Visio.Page
                            Dim targetShape As Visio.Shape

                            If Not drawing Is Nothing Then

                                shapeDocId = params("doc")
                                shapePageId = params("page")
                                shapeId = params("shape")

                                shapeDocument = visioApplication.Documents(shapeDocId)
                                shapePage = shapeDocument.Pages.ItemU(shapePageId)
                                targetShape = shapePage.Shapes.ItemU(shapeId)

                            End If

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)

                        End Try

                    Case SHOW_SHAPE_CONNECTIONS

                        Try
                            Dim shapeDocId As Integer
                            Dim shapePageId As Integer
                            Dim shapeId As String
                            Dim shapeDocument As Visio.Document
                            Dim shapePage As Visio.Page
                            Dim targetShape As Visio.Shape

                            If Not drawing Is Nothing Then

                                shapeDocId = params("doc")
                                shapePageId = params("page")
                                shapeId = params("shape")

                                shapeDocument = visioApplication.Documents(shapeDocId)
                                shapePage = shapeDocument.Pages.ItemU(shapePageId)
                                targetShape = shapePage.Shapes.ItemU(shapeId)

                                ' The arguments True, False, False and Nothing are fixed for every
                                ' such command, and the marker context cannot change them.
                                drawing.SelectConnected(targetShape, True, False, False, Nothing)

                            End If

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)

                        End Try

                    Case ACTIVATE_CUSTOMER_HERO
                        Try

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case ACTIVATE_CABINET_HERO
                        Try

                        Catch exc As Exception

                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case MOVE_SHAPE

                        Try
                            Dim shapeDocId As Integer
                            Dim shapePageId As Integer
                            Dim shapeId As String
                            Dim shapeDocument As Visio.Document
                            Dim shapePage As Visio.Page
                            Dim targetShape As Visio.Shape

                            If Not drawing Is Nothing Then

                                shapeDocId = params("doc")
                                shapePageId = params("page")
                                shapeId = params("shape")

                                shapeDocument = visioApplication.Documents(shapeDocId)
                                shapePage = shapeDocument.Pages.ItemU(shapePageId)
                                targetShape = shapePage.Shapes.ItemU(shapeId)

                                ' MOVE_SHAPE follows the same rules as the other shape commands:
                                ' it needs a drawing for the active document and resolves doc,
                                ' page and shape in the same way.
                                drawing.MoveShape(targetShape)

                            End If

                        Catch exc As Exception
                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case DOCUMENT_CREATED

                        Try
                            ' params("doc") is a string and is converted to the Integer parameter
                            ' on the call. A non-numeric value throws here, and the exception is
                            ' logged and shown.
                            handleDocumentCreatedEvent(params("doc"))
                        Catch exc As Exception
                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case DOCUMENT_OPENED

                        Try
                            handleDocumentOpenedEvent(params("doc"))
                        Catch exc As Exception
                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case DOCUMENT_CREATED_ADVISORY

                        Try
                            ' Same steps as CONFIGURE_EVENT: only when the active document has no
                            ' drawing, queue a document-open marker on the document and register
                            ' it now.
                            If (drawing Is Nothing) Then

                                docId = CInt(params("doc"))
                                theDocument = visioApplication.Documents.Item(docId)

                                theDocument.EventList.Add(Visio.VisEventCodes.visEvtCodeDocOpen, 1, "QueueMarkerEvent", "/solution=NortavelIC" + " /cmd=" + CStr(DOCUMENT_OPENED))

                                handleDocumentOpenedEvent(docId)
                            End If

                        Catch exc As Exception
                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case BEGIN_EXCLUDE_RANGE

                        Try
                            ' Unlike the other commands, this one treats the doc value as a
                            ' document ID resolved with ItemFromID. The drawing is then looked up
                            ' for that document, not for the active one, and it replaces the
                            ' active document's drawing in this variable.
                            docId = CInt(params("doc"))
                            theDocument = visioApplication.Documents.ItemFromID(docId)
                            drawing = GetDrawing(theDocument)
                            If Not drawing Is Nothing Then
                                drawing.BeginEventExcludeRange()
                            End If
                        Catch exc As Exception
                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                    Case END_EXCLUDE_RANGE

                        Try
                            docId = CInt(params("doc"))
                            ' Resolved in the same way as BEGIN_EXCLUDE_RANGE: an ID lookup, then
                            ' that document's own drawing.
                            theDocument = visioApplication.Documents.ItemFromID(docId)
                            drawing = GetDrawing(theDocument)
                            If Not drawing Is Nothing Then
                                drawing.EndEventExcludeRange()
                            End If
                        Catch exc As Exception
                            Common.LogException(exc)
                            Common.DisplayException(visioApplication, exc)
                        End Try

                End Select

            End If

        Catch exc As Exception
            ' This is a global exception handler, meaning that it is just mopping up exceptions that
            ' anything in the body of this function could possibly throw.  It should never be executed.

            Common.LogException(exc)
            Common.DisplayException(visioApplication, exc)

        End Try

    End Sub
    ''' <summary>
    ''' Designed for post-event housekeeping tasks.  Each drawing gets notified
    ''' when the event queue empties.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub handleNonePending()

        ' Nothing to update if no Visio documents.

        If visioApplication.ActiveDocument Is Nothing Then

            Exit Sub

        End If

        ' Every registered drawing is notified, not only the active one. The table must not gain
        ' or lose entries during the loop, because a Hashtable enumerator throws
        ' InvalidOperationException once the table changes.
        Dim iterator As IDictionaryEnumerator

        iterator = documentDrawingHash.GetEnumerator()

        While iterator.MoveNext()
            Dim drawing As nicDrawing
            drawing = DirectCast(iterator.Value, nicDrawing)

            drawing.HandleNonePending()
        End While

    End Sub

    Private Sub handlePageTurned(ByVal activeWindow As Visio.Window)

        Dim aDrawing As nicDrawing = Nothing
        Dim anchorBar As nicAnchorBar = Nothing

        Dim visioPage As Visio.Page

        visioPage = activeWindow.Page

        aDrawing = GetDrawing(activeWindow.Document)
        If Not aDrawing Is Nothing Then
            anchorBar = aDrawing.AnchorBar
        Else
            anchorBar = Nothing
        End If


    End Sub
    ''' <summary>
    ''' Handles the event of a particular window being activated.
    ''' </summary>
    ''' <param name="activeWindow">The window that is newly activated by Visio.</param>
    ''' <remarks></remarks>
    Private Sub handleWindowActivated(ByVal activeWindow As Visio.Window)

        Dim anchorBar As nicAnchorBar = Nothing
        Dim drawing As nicDrawing = Nothing

        Dim hashEnumerator As IDictionaryEnumerator

        Dim activedrawing As nicDrawing = Nothing
        Try

            If activeWindow.Type = Visio.VisWinTypes.visDrawing And activeWindow.SubType = Visio.VisWinSubtypes.visPageWin Then
                hashEnumerator = documentDrawingHash.GetEnumerator()

                activedrawing = Me.GetDrawing(activeWindow.Document)

                While (hashEnumerator.MoveNext())
                    drawing = CType(hashEnumerator.Value, nicDrawing)
                    If Not Object.Equals(activedrawing, drawing) Then

                    End If
                End While

            End If

            If visioApplication.TypelibMajorVersion > 4 Or (visioApplication.TypelibMajorVersion < 5 And visioApplication.TypelibMinorVersion > 12) Then
            End If
        Catch ex As System.Runtime.InteropServices.COMException

            Common.LogException(ex)
            Common.DisplayException(visioApplication, ex)

        End Try

    End Sub
    ''' <summary>
    ''' Handle a window being closed.
    ''' </summary>
    ''' <param name="closedWindow"></param>
    ''' <remarks></remarks>
    Private Sub handleWindowClosed(ByVal closedWindow As Visio.Window)

        If visioApplication.ActiveDocument Is Nothing Then

            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Handles the event of a particular window being opened.
    ''' </summary>
    ''' <param name="openedWindow">The window that is newly opened by Visio.</param>
    ''' <remarks></remarks>
    Private Sub handleWindowOpened(ByVal openedWindow As Visio.Window)

        ' Nothing to do if no Visio document.

        If visioApplication.ActiveDocument Is Nothing Then
            Exit Sub
        End If

        ' Only a drawing page window whose document has a registered drawing is passed to
        ' closeShapeSearchWindow. Page windows of unregistered documents are left as they are.
        If openedWindow.Type = Visio.VisWinTypes.visDrawing And openedWindow.SubType = Visio.VisWinSubtypes.visPageWin Then

            Dim aDrawing As nicDrawing
            aDrawing = GetDrawing(openedWindow.Document)
            If Not aDrawing Is Nothing Then

                'here we have to close the shape search 
                closeShapeSearchWindow(openedWindow)
            End If

        ElseIf openedWindow.Type = Visio.VisWinTypes.visDockedStencilBuiltIn AndAlso openedWindow.Document.Company = "Nortavel Cabling Solutions" Then
            ' This branch is for a built-in docked stencil window whose document's Company
            ' property equals the fixed company string. The stencil window belongs to the stencil
            ' document, so the drawing is looked up through the parent window's document instead.
            Dim parentW As Visio.Window = openedWindow.ParentWindow
            Dim aDrawing As nicDrawing

            aDrawing = GetDrawing(parentW.Document)

            'The stencil has to be open not documents
            'The documents will be added as "normal" documents and will not create a product list in the nicAnchorbar
            If Not aDrawing Is Nothing AndAlso Not Globals.ThisAddIn.Products.ContainsStencil(openedWindow.Document.Name) Then
                ' AndAlso stops before AnchorBar is read when there is no drawing. Products are
                ' synced only for a stencil whose document name is not yet in the add-in's product
                ' list.
                aDrawing.AnchorBar.SyncProducts()
            End If


        End If
    End Sub

    ''' <summary>
    ''' Passes each window of the given document to the Window overload, which acts only on drawing
    ''' page windows. A window is matched by comparing its Document with the given document using
    ''' Is, so windows of other documents are skipped.
    ''' </summary>
    Private Sub closeShapeSearchWindow(ByVal theDocument As Visio.Document)

        Dim visWindow As Visio.Window
        Dim intNbrWindows As Short
        Dim i As Short

        intNbrWindows = visioApplication.Windows.Count

        ' Visio collections are 1-based. The count is read once, so the loop
        ' covers the windows that were open when it started.
        For i = 1 To intNbrWindows
            visWindow = visioApplication.Windows.Item(i)
            If visWindow.Document Is theDocument Then
                closeShapeSearchWindow(visWindow)
            End If
        Next i


    End Sub
    ''' <summary>
    ''' Hides the child window with the fixed ID 1669 inside a drawing page window and leaves other
    ''' window types alone. A COM failure, such as having no child window with that ID, is logged
    ''' and shown instead of being passed on.
    ''' </summary>
    Private Sub closeShapeSearchWindow(ByVal activeWindow As Visio.Window)

        Try

            If activeWindow.Type = Visio.VisWinTypes.visDrawing And activeWindow.SubType = Visio.VisWinSubtypes.visPageWin Then
                activeWindow.Windows.ItemFromID(1669).Visible = False
            End If

        Catch ex As System.Runtime.InteropServices.COMException

            Common.LogException(ex)
            Common.DisplayException(visioApplication, ex)

        End Try

    End Sub
    ''' <summary>
    ''' Subscribes this object to each application event that VisEventProc dispatches. Every field
    ''' is checked before its AddAdvise call, so calling again after a partial failure adds only the
    ''' missing subscriptions. Because AddAdvise receives Me as the sink, the class implements
    ''' IVisEventProc.
    ''' </summary>
    Private Sub addAdviseEvents()

        Try

            Dim eventList As EventList
            eventList = visioApplication.EventList

            If beforeQuitEvent Is Nothing Then
                beforeQuitEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtBeforeQuit, Me, "", "")
            End If
            If selectionDeletedEvent Is Nothing Then
                selectionDeletedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeBefSelDel, Me, "", "")
            End If
            If windowActivatedEvent Is Nothing Then
                windowActivatedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtWinActivate, Me, "", "")
            End If
            If windowChangedEvent Is Nothing Then
                windowChangedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtMod + Visio.VisEventCodes.visEvtWindow, Me, "", "")
            End If
            If windowPageTurnEvent Is Nothing Then
                windowPageTurnEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeWinPageTurn, Me, "", "")
            End If
            If windowClosedEvent Is Nothing Then
                windowClosedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtWindow, Me, "", "")
            End If
            If windowOpenedEvent Is Nothing Then
                windowOpenedEvent = eventList.AddAdvise(&H8001S, Me, "", "")
            End If
            If documentClosedEvent Is Nothing Then
                documentClosedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtDel + Visio.VisEventCodes.visEvtDoc, Me, "", "")
            End If
            If nonePendingEvent Is Nothing Then
                nonePendingEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtNonePending, Me, "", "")
            End If
            If selectionChangedEvent Is Nothing Then
                selectionChangedEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeWinSelChange, Me, "", "")
            End If
            If beforeWindowSelDeleteEvent Is Nothing Then
                beforeWindowSelDeleteEvent = eventList.AddAdvise(Visio.VisEventCodes.visEvtCodeBefWinSelDel, Me, "", "")
            End If
            If queryCancelSelDelEvent Is Nothing Then
                queryCancelSelDelEvent = eventList.AddAdvise(903, Me, "", "")
            End If

        Catch ex As System.Exception
            ' A failure stops the registrations that follow it. Those already made stay active and
            ' their fields stay set, and the error text is shown in a message box rather than
            ' logged.
            MessageBox.Show(ex.Message.ToString, "AddAdviseEvents")
        End Try

    End Sub

    ''' <summary>
    ''' Reverses addAdviseEvents field by field. Each event is disabled, deleted from Visio's event
    ''' list and released, and its field is set to Nothing so that a later addAdviseEvents call
    ''' registers it again. Fields that are already Nothing are skipped. There is no Try here, so an
    ''' exception partway through leaves the remaining events subscribed.
    ''' </summary>
    Private Sub unAdviseEvents()

        If Not beforeQuitEvent Is Nothing Then
            beforeQuitEvent.Enabled = 0
            beforeQuitEvent.Delete()
            ' ReleaseComObject runs only on a real COM object and only after Delete, and the field
            ' is cleared right after, so the released wrapper is never used again.
            If System.Runtime.InteropServices.Marshal.IsComObject(beforeQuitEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(beforeQuitEvent)
            beforeQuitEvent = Nothing
        End If
        If Not selectionDeletedEvent Is Nothing Then
            selectionDeletedEvent.Enabled = 0
            selectionDeletedEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(selectionDeletedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(selectionDeletedEvent)
            selectionDeletedEvent = Nothing
        End If
        If Not windowActivatedEvent Is Nothing Then
            windowActivatedEvent.Enabled = 0
            windowActivatedEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(windowActivatedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(windowActivatedEvent)
            windowActivatedEvent = Nothing
        End If
        If Not windowChangedEvent Is Nothing Then
            windowChangedEvent.Enabled = 0
            windowChangedEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(windowChangedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(windowChangedEvent)
            windowChangedEvent = Nothing
        End If
        If Not windowPageTurnEvent Is Nothing Then
            windowPageTurnEvent.Enabled = 0
            windowPageTurnEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(windowPageTurnEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(windowPageTurnEvent)
            windowPageTurnEvent = Nothing
        End If
        If Not windowClosedEvent Is Nothing Then
            windowClosedEvent.Enabled = 0
            windowClosedEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(windowClosedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(windowClosedEvent)
            windowClosedEvent = Nothing
        End If
        If Not windowOpenedEvent Is Nothing Then
            windowOpenedEvent.Enabled = 0
            windowOpenedEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(windowOpenedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(windowOpenedEvent)
            windowOpenedEvent = Nothing
        End If
        If Not documentClosedEvent Is Nothing Then
            documentClosedEvent.Enabled = 0
            documentClosedEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(documentClosedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(documentClosedEvent)
            documentClosedEvent = Nothing
        End If
        If Not nonePendingEvent Is Nothing Then
            nonePendingEvent.Enabled = 0
            nonePendingEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(nonePendingEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(nonePendingEvent)
            nonePendingEvent = Nothing
        End If
        If Not selectionChangedEvent Is Nothing Then
            selectionChangedEvent.Enabled = 0
            selectionChangedEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(selectionChangedEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(selectionChangedEvent)
            selectionChangedEvent = Nothing
        End If
        If Not beforeWindowSelDeleteEvent Is Nothing Then
            beforeWindowSelDeleteEvent.Enabled = 0
            beforeWindowSelDeleteEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(beforeWindowSelDeleteEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(beforeWindowSelDeleteEvent)
            beforeWindowSelDeleteEvent = Nothing
        End If
        If Not queryCancelSelDelEvent Is Nothing Then
            queryCancelSelDelEvent.Enabled = 0
            queryCancelSelDelEvent.Delete()
            If System.Runtime.InteropServices.Marshal.IsComObject(queryCancelSelDelEvent) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(queryCancelSelDelEvent)
            queryCancelSelDelEvent = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Holds one Visio.Event for each subscription made in addAdviseEvents, where Nothing means not
    ''' subscribed. unAdviseEvents releases and clears these fields.
    ''' </summary>
    Private beforeQuitEvent As Visio.Event
    Private documentClosedEvent As Visio.Event
    Private nonePendingEvent As Visio.Event
    Private selectionDeletedEvent As Visio.Event
    Private windowActivatedEvent As Visio.Event
    Private windowClosedEvent As Visio.Event
    Private windowChangedEvent As Visio.Event
    Private windowOpenedEvent As Visio.Event
    Private windowPageTurnEvent As Visio.Event
    Private selectionChangedEvent As Visio.Event
    Private beforeWindowSelDeleteEvent As Visio.Event
    Private queryCancelSelDelEvent As Visio.Event

    Private resourceManager As System.Resources.ResourceManager = _
    New System.Resources.ResourceManager("Resource", _
    System.Reflection.Assembly.GetExecutingAssembly())

    Const treeViewPopupTag As String = "NICDrawingPopup"
    Const viewNicExplorerMenuItem As String = "viewNICExplorerClick"
    Const viewAboutMenuItem As String = "viewNICDrawingAboutClick"
    Const viewSettingsMenuItem As String = "viewNICSettingsClick"
    Const viewReport1MenuItem As String = "viewNICReport1Click"
    Const viewReport2MenuItem As String = "viewNICReport2Click"

    ''' <summary>
    ''' Only stores the application. No events are subscribed until the first drawing is registered
    ''' through handleDocumentOpenedEvent.
    ''' </summary>
    Public Sub New(ByVal vsoApplication As Visio.Application)
        visioApplication = vsoApplication
    End Sub
#Region " IDisposable Support "
    ''' <summary>
    ''' Set after the first Dispose(Boolean) call, so any later Dispose does no work.
    ''' </summary>
    Private disposed As Boolean
    ''' <summary>
    ''' Releases the events and all drawings.
    ''' </summary>
    ''' <remarks>Do not make this method Overridable.
    ''' A derived class should not be able to override this method.</remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(True) runs the managed cleanup. SuppressFinalize afterwards tells the runtime
        ' that this object needs no finalization.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Should not propose this method in order to implement IDispose properly at a shallow class.
    ''' See http://www.ondotnet.com/pub/a/dotnet/2002/09/09/idispose.html?page=2
    ''' for a long clear description of this topic.
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Private Sub Dispose(ByVal disposing As Boolean)
        ' Überprüfen, um zu sehen, ob Dispose bereits aufgerufen wurde.
        If Not disposed Then
            ' The subscriptions made by addAdviseEvents are removed before the drawings are
            ' disposed, and the table is emptied afterwards. Unlike handleDocumentClosed, this
            ' path does not set IsClosing on the drawings before disposing them.
            If disposing Then
                'Dispose all components and unsubscribe all the events
                unAdviseEvents()

                'Dispose all drawing
                Dim hashEnumerator As IDictionaryEnumerator = documentDrawingHash.GetEnumerator()

                Dim element As nicDrawing
                While (hashEnumerator.MoveNext())
                    element = CType(hashEnumerator.Value, nicDrawing)
                    element.Dispose()
                End While

                'delete the hashtable
                documentDrawingHash.Clear()
            End If

        End If

        disposed = True
    End Sub
#End Region

    ''' <summary>
    ''' Set to True by VisEventProc when the application's before-quit event arrives, and read
    ''' through IsQuiting.
    ''' </summary>
    Private _IsQuiting As Boolean = False
    ''' <summary>
    ''' Returns true if visio will exit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsQuiting() As Boolean
        Get
            Return _IsQuiting
        End Get
        Set(ByVal value As Boolean)
            _IsQuiting = value
        End Set
    End Property

End Class
