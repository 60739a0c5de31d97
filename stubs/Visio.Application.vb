' Stand-in for Visio's Application (Microsoft.Office.Interop.Visio): documents, windows, events
' delivered to advised IVisEventProc sinks, the marker queue, undo and add-ons. It does the host's
' part for real so that an add-in's code runs unchanged; it draws nothing itself (see Visio.Host.vb).
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Microsoft.Office.Interop.Visio

    ''' <summary>Visio's event sink interface: VisEventProc is called for each advised event.</summary>
    Public Interface IVisEventProc
        Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object
    End Interface

    ''' <summary>An add-in's own undo unit, kept in Visio's undo steps.</summary>
    Public Interface IVBUndoUnit
        ReadOnly Property Description() As String
        Sub [Do](ByVal pMgr As IVBUndoManager)
        Sub OnNextAdd()
        ReadOnly Property UnitSize() As Integer
        ReadOnly Property UnitTypeCLSID() As String
        ReadOnly Property UnitTypeLong() As Integer
    End Interface

    ''' <summary>What an undo unit hands itself back to while it is undone or redone.</summary>
    Public Interface IVBUndoManager
        Sub Add(ByVal pUnit As IVBUndoUnit)
    End Interface

    Public Class Application
        Private ReadOnly _version As String
        Private ReadOnly _language As Integer
        Private ReadOnly _documents As Documents
        Private ReadOnly _windows As Windows
        Private ReadOnly _events As EventList
        Private ReadOnly _addons As Addons
        Private _activeWindow As Window
        Private _alertResponse As Short
        Private _eventsEnabled As Boolean = True
        Private _undoEnabled As Boolean = True
        Private _nextDocumentId As Integer = 1
        Private _nextDocumentNumber As Integer = 1
        Private _sequence As Integer
        Private _depth As Integer
        Private ReadOnly _markers As New Queue(Of String)
        Private ReadOnly _eventInfo As New Stack(Of String)
        Private _processing As Boolean
        Private _quitting As Boolean
        Friend ReadOnly SearchFolders As New List(Of String)

        ''' <summary>A Visio of that version ("16.0"; below "11.0" to try an old one) and language (1033, 1036).</summary>
        Public Sub New(Optional ByVal version As String = "16.0", Optional ByVal language As Integer = 1033)
            _version = version
            _language = language
            _documents = New Documents(Me)
            _windows = New Windows(Me, Nothing)
            _events = New EventList(Me, Nothing)
            _addons = New Addons(Me)
            SearchFolders.Add(AppDomain.CurrentDomain.BaseDirectory)
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return "Microsoft Visio"
            End Get
        End Property

        Public ReadOnly Property Version() As String
            Get
                Return _version
            End Get
        End Property

        Public ReadOnly Property Language() As Integer
            Get
                Return _language
            End Get
        End Property

        Public ReadOnly Property TypelibMajorVersion() As Short
            Get
                Return CShort(Math.Truncate(Double.Parse(_version, CultureInfo.InvariantCulture)))
            End Get
        End Property

        Public ReadOnly Property TypelibMinorVersion() As Short
            Get
                Dim v = Double.Parse(_version, CultureInfo.InvariantCulture)
                Return CShort(Math.Round((v - Math.Truncate(v)) * 10))
            End Get
        End Property

        ''' <summary>0: alerts are shown to the user; otherwise the answer given in their place.</summary>
        Public Property AlertResponse() As Short
            Get
                Return _alertResponse
            End Get
            Set(ByVal value As Short)
                _alertResponse = value
            End Set
        End Property

        Public ReadOnly Property Documents() As Documents
            Get
                Return _documents
            End Get
        End Property

        Public ReadOnly Property Windows() As Windows
            Get
                Return _windows
            End Get
        End Property

        Public ReadOnly Property EventList() As EventList
            Get
                Return _events
            End Get
        End Property

        Public ReadOnly Property Addons() As Addons
            Get
                Return _addons
            End Get
        End Property

        Public ReadOnly Property ActiveWindow() As Window
            Get
                Return _activeWindow
            End Get
        End Property

        Public ReadOnly Property ActiveDocument() As Document
            Get
                Return If(_activeWindow Is Nothing, Nothing, _activeWindow.Document)
            End Get
        End Property

        Public ReadOnly Property ActivePage() As Page
            Get
                Return If(_activeWindow Is Nothing, Nothing, _activeWindow.Page)
            End Get
        End Property

        Public Property EventsEnabled() As Short
            Get
                Return If(_eventsEnabled, CShort(-1), CShort(0))
            End Get
            Set(ByVal value As Short)
                _eventsEnabled = value <> 0
            End Set
        End Property

        ''' <summary>
        ''' EventInfo(0): the context of the marker event being handled ("" outside one).
        ''' </summary>
        Public ReadOnly Property EventInfo(ByVal nEventSeqNum As Integer) As String
            Get
                Return If(_eventInfo.Count > 0, _eventInfo.Peek(), "")
            End Get
        End Property

        Friend Function NextDocumentId() As Integer
            _nextDocumentId += 1
            Return _nextDocumentId - 1
        End Function

        Friend Function NextDocumentNumber() As Integer
            _nextDocumentNumber += 1
            Return _nextDocumentNumber - 1
        End Function

        ''' <summary>A value with units ("2 in", "50 mm", 3) in other units ("in", "mm", a unit code).</summary>
        Public Function ConvertResult(ByVal StringOrNumber As Object, ByVal UnitsIn As Object, ByVal UnitsOut As Object) As Double
            Dim internal As Double
            If TypeOf StringOrNumber Is String Then
                internal = VisioFormula.ToNumber(VisioFormula.Evaluate(CStr(StringOrNumber), Nothing))
                If UnitsIn IsNot Nothing AndAlso Not CStr(StringOrNumber).Trim().Any(Function(c) Char.IsLetter(c)) Then internal = VisioFormula.ToInternal(internal, UnitsIn)
            Else
                internal = VisioFormula.ToInternal(CDbl(StringOrNumber), UnitsIn)
            End If
            Return VisioFormula.FromInternal(internal, UnitsOut)
        End Function

        ''' <summary>Runs a user-interface command; the stand-in knows visCmdViewFitInWindow.</summary>
        Public Sub DoCmd(ByVal CommandID As Short)
            If CommandID = VisUICmds.visCmdViewFitInWindow Then
                If _activeWindow IsNot Nothing Then _activeWindow.FitInWindow()
                Return
            End If
            Throw New COMException("The stand-in does not know command " & CommandID, &H86DB0898)
        End Sub

        ''' <summary>Quits: BeforeQuit to the sinks, then every document is closed.</summary>
        Public Sub Quit()
            If _quitting Then Return
            _quitting = True
            Fire(VisEventCodes.visEvtApp + VisEventCodes.visEvtBeforeQuit, Me, Me, Nothing)
            For Each d In _documents.List.ToList()
                CloseDocument(d)
            Next
        End Sub

#Region "Events"

        ''' <summary>Event codes as Visio hands them to a sink: a Short (32768 and up wrap round).</summary>
        Friend Shared Function AsShort(ByVal code As Integer) As Short
            Return CShort(If(code > 32767, code - 65536, code))
        End Function

        ''' <summary>
        ''' Delivers an event to the application's sinks and to those of the document's EventList
        ''' that are advised for its code. Queued markers and NonePending follow once the outermost
        ''' event has returned. With events off the operation still ends its undo step.
        ''' </summary>
        Friend Sub Fire(ByVal code As Integer, ByVal source As Object, ByVal subject As Object, ByVal document As Document, Optional ByVal moreInfo As Object = Nothing)
            If Not _eventsEnabled Then
                CloseUndoStep()
                Return
            End If
            Dim shortCode = AsShort(code)
            _sequence += 1
            Dim seq = _sequence
            _depth += 1
            Try
                _events.Deliver(shortCode, seq, subject, moreInfo)
                If document IsNot Nothing Then document.EventList.Deliver(shortCode, seq, subject, moreInfo)
            Finally
                _depth -= 1
            End Try
            If _depth = 0 Then EndOfOperation()
        End Sub

        ''' <summary>Runs a host operation as one: its events' markers and its undo step come after it.</summary>
        Friend Sub RunOperation(ByVal body As Action)
            _depth += 1
            Try
                body()
            Finally
                _depth -= 1
            End Try
            If _depth = 0 Then EndOfOperation()
        End Sub

        ''' <summary>Queues a marker; it is delivered once the current call or event has returned.</summary>
        Public Function QueueMarkerEvent(ByVal ContextString As String) As Integer
            _markers.Enqueue(ContextString)
            _sequence += 1
            If _depth = 0 Then
                Dim context = SynchronizationContext.Current
                If System.Windows.Forms.Application.MessageLoop AndAlso context IsNot Nothing Then
                    context.Post(Sub(state) EndOfOperation(), Nothing)
                Else
                    EndOfOperation()
                End If
            End If
            Return _sequence
        End Function

        ''' <summary>Delivers the queued markers, then NonePending once the queue is empty.</summary>
        Private Sub EndOfOperation()
            CloseUndoStep()
            If _processing Then Return
            _processing = True
            Try
                Dim rounds = 0
                Do
                    Dim hadMarkers = _markers.Count > 0
                    While _markers.Count > 0
                        Dim context = _markers.Dequeue()
                        _eventInfo.Push(context)
                        _depth += 1
                        Try
                            _sequence += 1
                            If _eventsEnabled Then _events.Deliver(AsShort(VisEventCodes.visEvtApp + VisEventCodes.visEvtMarker), _sequence, Me, context)
                        Finally
                            _depth -= 1
                            _eventInfo.Pop()
                        End Try
                        CloseUndoStep()
                    End While
                    _depth += 1
                    Try
                        _sequence += 1
                        If _eventsEnabled Then _events.Deliver(AsShort(VisEventCodes.visEvtApp + VisEventCodes.visEvtNonePending), _sequence, Me, Nothing)
                    Finally
                        _depth -= 1
                    End Try
                    CloseUndoStep()
                    rounds += 1
                    If Not hadMarkers OrElse _markers.Count = 0 OrElse rounds > 10 Then Exit Do
                Loop
            Finally
                _processing = False
            End Try
        End Sub

        ''' <summary>A document was created or opened: its window, then the events, its own included.</summary>
        Friend Sub DocumentAdded(ByVal doc As Document, ByVal code As Integer)
            If doc.Type = 1 Then
                Dim w = _windows.AddWindow(doc.Name, doc, VisWinTypes.visDrawing, CShort(VisWinSubtypes.visPageWin))
                w.Page = If(doc.Pages.Count > 0, doc.Pages(1), Nothing)
                Dim search = w.Windows.AddWindow("Search for Shapes", doc, VisWinTypes.visAnchorBarAddon, 0)
                search.SetId(1669)
                Fire(VisEventCodes.visEvtAdd + VisEventCodes.visEvtWindow, Me, w, Nothing)
                ActivateWindow(w)
            End If
            Fire(code, Me, doc, doc)
        End Sub

        Friend Sub ActivateWindow(ByVal w As Window)
            If _activeWindow Is w Then Return
            _activeWindow = w
            Fire(VisEventCodes.visEvtApp + VisEventCodes.visEvtWinActivate, Me, w, Nothing)
        End Sub

        ''' <summary>Closes a document: BeforeDocumentClose, its windows closed, then it is gone.</summary>
        Friend Sub CloseDocument(ByVal doc As Document)
            Fire(VisEventCodes.visEvtDel + VisEventCodes.visEvtDoc, Me, doc, doc)
            For Each w In _windows.List.Where(Function(x) x.Document Is doc).ToList()
                CloseWindow(w)
            Next
            _documents.List.Remove(doc)
            doc._closed = True
            For Each w In _windows.List
                w.UndockStencil(doc)
            Next
        End Sub

        Friend Sub CloseWindow(ByVal w As Window)
            Fire(VisEventCodes.visEvtDel + VisEventCodes.visEvtWindow, Me, w, Nothing)
            w.Closed()
            If w.ParentWindow Is Nothing Then _windows.List.Remove(w) Else w.ParentWindow.Windows.List.Remove(w)
            If _activeWindow Is w Then
                _activeWindow = Nothing
                If _windows.List.Count > 0 Then ActivateWindow(_windows.List(_windows.List.Count - 1))
            End If
        End Sub

        Friend Sub PageDeleted(ByVal page As Page)
            For Each w In _windows.List.Where(Function(x) x.Page Is page)
                w.Page = If(page.Document.Pages.Count > 0, page.Document.Pages(1), Nothing)
            Next
        End Sub

        Friend Sub Selections_Remove(ByVal shapes As List(Of Shape))
            For Each w In _windows.List
                w.Unselect(shapes)
            Next
        End Sub

#End Region

#Region "Undo"

        Private Class UndoEntry
            Public Undo As Action
            Public Redo As Action
            Public Unit As IVBUndoUnit
        End Class

        ''' <summary>Collects the units that Do hands back, for the opposite direction.</summary>
        Private Class UndoCollector
            Implements IVBUndoManager
            Public ReadOnly Entries As New List(Of UndoEntry)

            Public Sub Add(ByVal pUnit As IVBUndoUnit) Implements IVBUndoManager.Add
                Entries.Add(New UndoEntry With {.Unit = pUnit})
            End Sub
        End Class

        Private Class UndoScope
            Public ID As Integer
            Public Name As String
            Public Entries As New List(Of UndoEntry)
        End Class

        Private ReadOnly _undoStack As New List(Of List(Of UndoEntry))
        Private ReadOnly _redoStack As New List(Of List(Of UndoEntry))
        Private ReadOnly _scopes As New List(Of UndoScope)
        Private _currentStep As List(Of UndoEntry)
        Private _lastUnit As IVBUndoUnit
        Private _undoing As Boolean
        Private _nextScopeId As Integer = 1

        Public Property UndoEnabled() As Boolean
            Get
                Return _undoEnabled
            End Get
            Set(ByVal value As Boolean)
                _undoEnabled = value
                If Not value Then PurgeUndo()
            End Set
        End Property

        Public ReadOnly Property IsUndoingOrRedoing() As Boolean
            Get
                Return _undoing
            End Get
        End Property

        Public ReadOnly Property IsInScope(ByVal nCmdID As Integer) As Boolean
            Get
                Return _scopes.Any(Function(s) s.ID = nCmdID)
            End Get
        End Property

        ''' <summary>Opens a scope: what is done until it ends is one undo step (or part of the step under way).</summary>
        Public Function BeginUndoScope(ByVal bstrUndoScopeName As String) As Integer
            If _scopes.Count = 0 Then CloseUndoStep()
            Dim scope As New UndoScope With {.ID = _nextScopeId, .Name = bstrUndoScopeName}
            _nextScopeId += 1
            _scopes.Add(scope)
            Return scope.ID
        End Function

        ''' <summary>
        ''' Ends a scope: committed, its changes join the enclosing scope or the operation under way,
        ''' else they are an undo step of their own; not committed, its changes are undone. An ID
        ''' that names no open scope (IDs start at 1) is an error.
        ''' </summary>
        Public Sub EndUndoScope(ByVal nScopeID As Integer, ByVal bCommit As Boolean)
            Dim scope = _scopes.FirstOrDefault(Function(s) s.ID = nScopeID)
            If scope Is Nothing Then Throw New COMException("No undo scope has that ID.", &H86DB0898)
            _scopes.Remove(scope)
            If Not bCommit Then
                RunStep(scope.Entries, True)
                Return
            End If
            For Each e In scope.Entries
                Record(e, False)
            Next
            If _scopes.Count = 0 Then CloseUndoStep()
        End Sub

        Public Sub PurgeUndo()
            _undoStack.Clear()
            _redoStack.Clear()
            _currentStep = Nothing
            _lastUnit = Nothing
        End Sub

        ''' <summary>Adds an add-in's unit to the current undo step (the operation under way, or the open scope).</summary>
        Public Sub AddUndoUnit(ByVal pUndoUnit As Object)
            Record(New UndoEntry With {.Unit = DirectCast(pUndoUnit, IVBUndoUnit)}, True)
        End Sub

        ''' <summary>Records a change of the stand-in's own state in the current undo step.</summary>
        Friend Sub Undo_Record(ByVal undo As Action, ByVal redo As Action)
            Record(New UndoEntry With {.Undo = undo, .Redo = redo}, True)
        End Sub

        ''' <summary>Adds an entry to the open scope or the current step; the unit added last hears of a new one (OnNextAdd).</summary>
        Private Sub Record(ByVal entry As UndoEntry, ByVal isNew As Boolean)
            If _undoing OrElse Not _undoEnabled Then Return
            If isNew Then
                If _lastUnit IsNot Nothing Then _lastUnit.OnNextAdd()
                _lastUnit = entry.Unit
            End If
            If _scopes.Count > 0 Then
                _scopes(_scopes.Count - 1).Entries.Add(entry)
                Return
            End If
            If _currentStep Is Nothing Then
                _currentStep = New List(Of UndoEntry)
                _undoStack.Add(_currentStep)
                _redoStack.Clear()
            End If
            _currentStep.Add(entry)
        End Sub

        ''' <summary>Ends the undo step of the operation that has just returned.</summary>
        Friend Sub CloseUndoStep()
            If _depth = 0 Then _currentStep = Nothing
        End Sub

        ''' <summary>Reverses a step, last change first; each unit's Do hands back what reverses it again.</summary>
        Private Function RunStep(ByVal entries As List(Of UndoEntry), ByVal undo As Boolean) As List(Of UndoEntry)
            Dim collector As New UndoCollector()
            _undoing = True
            Try
                For i = entries.Count - 1 To 0 Step -1
                    Dim e = entries(i)
                    If e.Unit IsNot Nothing Then
                        e.Unit.Do(collector)
                    Else
                        If undo Then e.Undo() Else e.Redo()
                        collector.Entries.Add(e)
                    End If
                Next
            Finally
                _undoing = False
            End Try
            _lastUnit = Nothing
            Return collector.Entries
        End Function

        ''' <summary>
        ''' Undo and Redo are refused, as Visio refuses them, inside an event, an open scope or
        ''' another undo; each runs as an operation, so NonePending follows it.
        ''' </summary>
        Private Sub UndoOrRedo(ByVal source As List(Of List(Of UndoEntry)), ByVal target As List(Of List(Of UndoEntry)), ByVal undo As Boolean)
            If _depth > 0 OrElse _scopes.Count > 0 OrElse _undoing Then Throw New COMException("Requested operation is presently disabled.", &H86DB0898)
            CloseUndoStep()
            If source.Count = 0 Then Return
            Dim stepEntries = source(source.Count - 1)
            source.RemoveAt(source.Count - 1)
            RunOperation(Sub() target.Add(RunStep(stepEntries, undo)))
        End Sub

        ''' <summary>Undoes the last step: the stand-in's changes and the add-ins' units.</summary>
        Public Sub Undo()
            UndoOrRedo(_undoStack, _redoStack, True)
        End Sub

        ''' <summary>Redoes the last undone step.</summary>
        Public Sub Redo()
            UndoOrRedo(_redoStack, _undoStack, False)
        End Sub

#End Region

    End Class

    ''' <summary>The events advised on the application or on a document.</summary>
    Public Class EventList
        Implements IEnumerable

        Private ReadOnly _app As Application
        Private ReadOnly _doc As Document
        Friend ReadOnly List As New List(Of [Event])
        Private _nextId As Integer = 1

        Friend Sub New(ByVal app As Application, ByVal doc As Document)
            _app = app
            _doc = doc
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>Advises a sink of an event code; VisEventProc is called for each such event.</summary>
        Public Function AddAdvise(ByVal EventCode As Short, ByVal SinkIUnkOrIDisp As Object, ByVal IIDSink As String, ByVal TargetArgs As String) As [Event]
            Dim sink = TryCast(SinkIUnkOrIDisp, IVisEventProc)
            If sink Is Nothing Then Throw New COMException("The sink does not implement IVisEventProc.", &H80004002)
            Return NewEvent(EventCode, 0, "", TargetArgs, sink)
        End Function

        ''' <summary>
        ''' A persistent event with an action: visActCodeRunAddon (1) runs the add-on named by
        ''' Target; "QueueMarkerEvent" queues TargetArgs with the document's index.
        ''' </summary>
        Public Function Add(ByVal EventCode As Short, ByVal Action As Short, ByVal Target As String, ByVal TargetArgs As String) As [Event]
            Return NewEvent(EventCode, Action, Target, TargetArgs, Nothing)
        End Function

        Private Function NewEvent(ByVal code As Short, ByVal action As Short, ByVal target As String, ByVal args As String, ByVal sink As IVisEventProc) As [Event]
            Dim e As New [Event](Me, _nextId, code, action, target, args, sink)
            _nextId += 1
            List.Add(e)
            Return e
        End Function

        Friend Sub Deliver(ByVal code As Short, ByVal seq As Integer, ByVal subject As Object, ByVal moreInfo As Object)
            Dim source As Object = If(_doc IsNot Nothing, CObj(_doc), _app)
            For Each e In List.Where(Function(x) x.EventCode = code AndAlso x.Enabled <> 0).ToList()
                If Not List.Contains(e) Then Continue For
                If e.Sink IsNot Nothing Then
                    ' Visio goes on with the next sink when one fails: the failure is only traced.
                    Try
                        e.Sink.VisEventProc(code, source, e.ID, seq, subject, moreInfo)
                    Catch ex As Exception
                        Trace.WriteLine("VisEventProc of event " & code & " failed: " & ex.ToString())
                    End Try
                ElseIf e.Action = 1 Then
                    RunAction(e)
                End If
            Next
        End Sub

        Private Sub RunAction(ByVal e As [Event])
            If e.Target = "QueueMarkerEvent" Then
                Dim docPart = If(_doc IsNot Nothing, " /doc=" & _doc.Index.ToString(CultureInfo.InvariantCulture), "")
                _app.QueueMarkerEvent(e.TargetArgs & docPart)
            Else
                _app.Addons.Item(e.Target).Run(e.TargetArgs)
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>An advised or persistent event; Enabled = 0 or Delete stops its delivery.</summary>
    Public Class [Event]
        Private ReadOnly _list As EventList
        Private ReadOnly _id As Integer
        Private ReadOnly _code As Short
        Private ReadOnly _action As Short
        Private ReadOnly _target As String
        Private ReadOnly _args As String
        Friend ReadOnly Sink As IVisEventProc
        Private _enabled As Boolean = True

        Friend Sub New(ByVal list As EventList, ByVal id As Integer, ByVal code As Short, ByVal action As Short, ByVal target As String, ByVal args As String, ByVal sink As IVisEventProc)
            _list = list
            _id = id
            _code = code
            _action = action
            _target = target
            _args = args
            Me.Sink = sink
        End Sub

        Public ReadOnly Property ID() As Integer
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property EventCode() As Short
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Action() As Short
            Get
                Return _action
            End Get
        End Property

        Public ReadOnly Property Target() As String
            Get
                Return _target
            End Get
        End Property

        Public ReadOnly Property TargetArgs() As String
            Get
                Return _args
            End Get
        End Property

        Public Property Enabled() As Short
            Get
                Return If(_enabled, CShort(-1), CShort(0))
            End Get
            Set(ByVal value As Short)
                _enabled = value <> 0
            End Set
        End Property

        Public Sub Delete()
            _list.List.Remove(Me)
        End Sub
    End Class

    ''' <summary>The add-ons Visio offers; here the report add-on "VisRpt".</summary>
    Public Class Addons
        Implements IEnumerable

        Private ReadOnly _list As New List(Of Addon)

        Friend Sub New(ByVal app As Application)
            _list.Add(New Addon("VisRpt"))
        End Sub

        Default Public ReadOnly Property Item(ByVal NameOrIndex As Object) As Addon
            Get
                If TypeOf NameOrIndex Is String Then
                    Dim a = _list.FirstOrDefault(Function(x) x.NameU = CStr(NameOrIndex))
                    If a Is Nothing Then Throw New COMException("No add-on of that name.", &H86DB0839)
                    Return a
                End If
                Return _list(CInt(NameOrIndex) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' An add-on. The stand-in's "VisRpt" takes the place of Visio's report add-on: it records the
    ''' arguments it was run with and writes them to standard output.
    ''' </summary>
    Public Class Addon
        Private ReadOnly _name As String
        Private ReadOnly _runs As New List(Of String)

        Friend Sub New(ByVal name As String)
            _name = name
        End Sub

        Public ReadOnly Property NameU() As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>The arguments of each run, oldest first.</summary>
        Public ReadOnly Property Runs() As IList(Of String)
            Get
                Return _runs.AsReadOnly()
            End Get
        End Property

        Public Sub Run(ByVal ArgString As String)
            _runs.Add(ArgString)
            Console.WriteLine(_name & " " & ArgString)
        End Sub
    End Class

End Namespace
