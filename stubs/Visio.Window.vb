' Stand-in for Visio's windows and selections (Microsoft.Office.Interop.Visio): drawing windows,
' their child windows (docked stencils, anchor bars), the selection and the view.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Visio

    ''' <summary>The windows of the application or the child windows of a window, 1-based.</summary>
    Public Class Windows
        Implements IEnumerable

        Private ReadOnly _app As Application
        Private ReadOnly _parent As Window
        Friend ReadOnly List As New List(Of Window)
        Private Shared _nextId As Integer = 1

        Friend Sub New(ByVal app As Application, ByVal parent As Window)
            _app = app
            _parent = parent
        End Sub

        Public ReadOnly Property Count() As Short
            Get
                Return CShort(List.Count)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Short) As Window
            Get
                ' An index outside 1..Count surfaces as the List's ArgumentOutOfRangeException.
                ' Visio raises a COMException for an invalid window index.
                Return List(Index - 1)
            End Get
        End Property

        Public ReadOnly Property ItemFromID(ByVal nID As Integer) As Window
            Get
                Dim w = List.FirstOrDefault(Function(x) x.ID = nID)
                If w Is Nothing Then Throw New COMException("Invalid window identifier.", &H86DB0839)
                Return w
            End Get
        End Property

        ''' <summary>Adds a window (an anchor bar, say): visible and docked as the states ask.</summary>
        Public Function Add(Optional ByVal bstrCaption As Object = Nothing, Optional ByVal nFlags As Object = Nothing, Optional ByVal nType As Object = Nothing,
                            Optional ByVal nLeft As Object = Nothing, Optional ByVal nTop As Object = Nothing, Optional ByVal nWidth As Object = Nothing,
                            Optional ByVal nHeight As Object = Nothing, Optional ByVal bstrMergeID As Object = Nothing, Optional ByVal bstrMergeClass As Object = Nothing,
                            Optional ByVal nMergePosition As Object = Nothing) As Window
            ' Visio uses the position, size and merge arguments (nLeft, nTop, nWidth, nHeight,
            ' bstrMergeID, bstrMergeClass, nMergePosition) to place and merge the new window. This
            ' stub ignores all of them and uses only the caption, flags and type.
            Dim doc = If(_parent IsNot Nothing, _parent.Document, Nothing)
            Dim w = AddWindow(If(bstrCaption Is Nothing, "", CStr(bstrCaption)), doc, CInt(If(nType, VisWinTypes.visAnchorBarAddon)), 0)
            Dim flags = CInt(If(nFlags, 0))
            w.States = flags
            w.Visible = (flags And VisWindowStates.visWSVisible) <> 0
            _app.Fire(VisEventCodes.visEvtAdd + VisEventCodes.visEvtWindow, _app, w, Nothing)
            Return w
        End Function

        Friend Function AddWindow(ByVal caption As String, ByVal doc As Document, ByVal type As Integer, ByVal subType As Short) As Window
            Dim w As New Window(_app, _parent, _nextId, caption, doc, CShort(type), subType)
            _nextId += 1
            List.Add(w)
            Return w
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A window: a drawing window with its page, selection and view, or a child window. Its client
    ''' area is a WinForms panel (WindowHandle32) that the host window shows.
    ''' </summary>
    Public Class Window
        Private ReadOnly _app As Application
        Private ReadOnly _parent As Window
        Private _id As Integer
        Private _caption As String
        Private ReadOnly _doc As Document
        Private ReadOnly _type As Short
        Private ReadOnly _subType As Short
        Private ReadOnly _windows As Windows
        Private _page As Page
        Private _visible As Boolean = True
        Private _zoom As Double = 1
        Private _scrollX As Double, _scrollY As Double
        Private _mergeCaption As String = ""
        Private _mergeID As String = ""
        Private ReadOnly _selected As New List(Of Shape)
        Private ReadOnly _docked As New List(Of Document)
        Private _client As System.Windows.Forms.Panel
        Friend States As Integer

        ''' <summary>Raised when the window is shown or hidden, so the host window can follow.</summary>
        Public Event VisibleChanged As EventHandler

        Friend Sub New(ByVal app As Application, ByVal parent As Window, ByVal id As Integer, ByVal caption As String, ByVal doc As Document, ByVal type As Short, ByVal subType As Short)
            _app = app
            _parent = parent
            _id = id
            _caption = caption
            _doc = doc
            _type = type
            _subType = subType
            _windows = New Windows(app, Me)
        End Sub

        Friend Sub SetId(ByVal id As Integer)
            _id = id
        End Sub

        Public ReadOnly Property ID() As Integer
            Get
                Return _id
            End Get
        End Property

        Public Property Caption() As String
            Get
                Return _caption
            End Get
            Set(ByVal value As String)
                _caption = value
            End Set
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return _doc
            End Get
        End Property

        Public ReadOnly Property Type() As Short
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property SubType() As Short
            Get
                Return _subType
            End Get
        End Property

        Public ReadOnly Property Windows() As Windows
            Get
                Return _windows
            End Get
        End Property

        Public ReadOnly Property ParentWindow() As Window
            Get
                Return _parent
            End Get
        End Property

        Public Property MergeCaption() As String
            Get
                Return _mergeCaption
            End Get
            Set(ByVal value As String)
                _mergeCaption = value
            End Set
        End Property

        Public Property MergeID() As String
            Get
                Return _mergeID
            End Get
            Set(ByVal value As String)
                _mergeID = value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                If _visible = value Then Return
                _visible = value
                If _client IsNot Nothing Then _client.Visible = value
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The panel that is the window's client area.</summary>
        Public ReadOnly Property Client() As System.Windows.Forms.Control
            Get
                If _client Is Nothing Then
                    _client = New System.Windows.Forms.Panel() With {.Visible = _visible, .Name = _caption}
                End If
                Return _client
            End Get
        End Property

        ''' <summary>The handle of the client area, as Visio gives a window's HWND.</summary>
        Public ReadOnly Property WindowHandle32() As Integer
            Get
                Return Client.Handle.ToInt32()
            End Get
        End Property

        ''' <summary>The page shown; turning to another announces WindowTurnedToPage.</summary>
        Public Property Page() As Object
            Get
                Return _page
            End Get
            Set(ByVal value As Object)
                Dim p As Page = If(TypeOf value Is String, _doc.Pages(CStr(value)), DirectCast(value, Page))
                If p Is _page Then Return
                Dim hadPage = _page IsNot Nothing
                _page = p
                _selected.Clear()
                If hadPage Then _app.Fire(VisEventCodes.visEvtCodeWinPageTurn, _app, Me, Nothing)
            End Set
        End Property

        Public Property Zoom() As Double
            Get
                Return _zoom
            End Get
            Set(ByVal value As Double)
                _zoom = value
            End Set
        End Property

        ''' <summary>The page point at the centre of the view.</summary>
        Public Sub GetViewCenter(ByRef x As Double, ByRef y As Double)
            x = _scrollX
            y = _scrollY
        End Sub

        Public Sub ScrollViewTo(ByVal x As Double, ByVal y As Double)
            _scrollX = x
            _scrollY = y
        End Sub

        ''' <summary>Zooms so the whole page fits the client area, centred.</summary>
        Friend Sub FitInWindow()
            If _page Is Nothing Then Return
            Dim sheet = _page.PageSheet
            Dim w = If(sheet.CellExistsU("PageWidth", 0) <> 0, sheet.Cells("PageWidth").ResultIU, 8.5)
            Dim h = If(sheet.CellExistsU("PageHeight", 0) <> 0, sheet.Cells("PageHeight").ResultIU, 11)
            Dim size = If(_client IsNot Nothing AndAlso _client.Width > 0, _client.ClientSize, New System.Drawing.Size(800, 600))
            _zoom = Math.Min(size.Width / (w * 96), size.Height / (h * 96))
            ScrollViewTo(w / 2, h / 2)
        End Sub

        Friend Sub Closed()
            If _client IsNot Nothing Then _client.Dispose()
            _client = Nothing
        End Sub

#Region "Stencils"

        ''' <summary>Fills NameArray with the full names of the stencils docked in this window.</summary>
        Public Sub DockedStencils(ByRef NameArray As Array)
            Dim names(_docked.Count - 1) As String
            For i = 0 To _docked.Count - 1
                names(i) = _docked(i).FullName
            Next
            NameArray = names
        End Sub

        ''' <summary>Docks a stencil: a child window of type visDockedStencilBuiltIn, announced as opened.</summary>
        Friend Sub DockStencil(ByVal stencil As Document)
            If _docked.Contains(stencil) Then Return
            _docked.Add(stencil)
            Dim w = _windows.AddWindow(stencil.Name, stencil, VisWinTypes.visDockedStencilBuiltIn, 0)
            _app.Fire(VisEventCodes.visEvtAdd + VisEventCodes.visEvtWindow, _app, w, Nothing)
        End Sub

        Friend Sub UndockStencil(ByVal stencil As Document)
            _docked.Remove(stencil)
            _windows.List.RemoveAll(Function(w) w.Document Is stencil)
        End Sub

#End Region

#Region "Selection"

        ''' <summary>The selected shapes; setting it selects the shapes of another selection.</summary>
        Public Property Selection() As Selection
            Get
                Return New Selection(_app, _page, _selected)
            End Get
            Set(ByVal value As Selection)
                _selected.Clear()
                For Each s As Shape In value
                    _selected.Add(s)
                Next
                _app.Fire(VisEventCodes.visEvtCodeWinSelChange, _app, Me, _doc)
            End Set
        End Property

        ''' <summary>Selects or deselects a shape (visSelect, visDeselect, visDeselectAll + visSelect).</summary>
        Public Sub [Select](ByVal SheetObject As Shape, ByVal SelectAction As Short)
            If (SelectAction And VisSelectArgs.visDeselectAll) <> 0 Then _selected.Clear()
            Dim action = SelectAction And &HFF
            If action = VisSelectArgs.visDeselect Then
                _selected.Remove(SheetObject)
            ElseIf (action = VisSelectArgs.visSelect OrElse action = VisSelectArgs.visSubSelect) AndAlso Not _selected.Contains(SheetObject) Then
                _selected.Add(SheetObject)
            End If
            _app.Fire(VisEventCodes.visEvtCodeWinSelChange, _app, Me, _doc)
        End Sub

        Public Sub DeselectAll()
            _selected.Clear()
            _app.Fire(VisEventCodes.visEvtCodeWinSelChange, _app, Me, _doc)
        End Sub

        Friend Sub Unselect(ByVal shapes As List(Of Shape))
            _selected.RemoveAll(Function(s) shapes.Contains(s))
        End Sub

#End Region

        Public Overrides Function ToString() As String
            Return _caption
        End Function
    End Class

    ''' <summary>A set of shapes of one page, 1-based, as a window's selection or an event gives it.</summary>
    Public Class Selection
        Implements IEnumerable

        Private ReadOnly _app As Application
        Private ReadOnly _page As Page
        Private ReadOnly _list As List(Of Shape)

        Friend Sub New(ByVal app As Application, ByVal page As Page, ByVal shapes As IEnumerable(Of Shape))
            _app = app
            _page = page
            _list = New List(Of Shape)(shapes)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>Duplicates the selected shapes on their page, a little offset, and selects the copies.</summary>
        Public Function Duplicate() As Selection
            Dim copies As New List(Of Shape)
            _app.RunOperation(Sub()
                                  For Each s In _list
                                      Dim copy = _page.CopyShape(s, Nothing)
                                      copy._master = s._master
                                      copy.MoveBy(0.25, -0.25)
                                      _page.AddShape(copy)
                                      copies.Add(copy)
                                  Next
                              End Sub)
            Dim window = _app.ActiveWindow
            If window IsNot Nothing AndAlso window.Page Is _page Then window.Selection = New Selection(_app, _page, copies)
            Return New Selection(_app, _page, copies)
        End Function

        Public ReadOnly Property PrimaryItem() As Shape
            Get
                Return If(_list.Count > 0, _list(0), Nothing)
            End Get
        End Property

        Public ReadOnly Property ContainingPage() As Page
            Get
                Return _page
            End Get
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return If(_page Is Nothing, Nothing, _page.Document)
            End Get
        End Property

        ''' <summary>The extents of the selected shapes together.</summary>
        Public Sub BoundingBox(ByVal Flags As Short, ByRef lpr8Left As Double, ByRef lpr8Bottom As Double, ByRef lpr8Right As Double, ByRef lpr8Top As Double)
            ' Flags is ignored here. Every selected shape's corners count alike. In Visio, Flags
            ' selects what the box covers and how it is measured.
            Dim corners = _list.SelectMany(Function(s) s.Corners()).ToList()
            If corners.Count = 0 Then Throw New COMException("The selection is empty.", &H86DB0898)
            lpr8Left = corners.Min(Function(p) p.Key) : lpr8Right = corners.Max(Function(p) p.Key)
            lpr8Bottom = corners.Min(Function(p) p.Value) : lpr8Top = corners.Max(Function(p) p.Value)
        End Sub

        ''' <summary>Deletes the selected shapes (BeforeSelectionDelete first).</summary>
        Public Sub Delete()
            If _page Is Nothing OrElse _list.Count = 0 Then Return
            Dim shapes = _list.ToList()
            _app.RunOperation(Sub() _page.DeleteShapes(shapes))
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

End Namespace
