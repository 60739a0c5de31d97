' Stand-in for Visio's documents, pages, masters and shape collections
' (Microsoft.Office.Interop.Visio): what a drawing, stencil or template holds.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Visio

    ''' <summary>The open documents, 1-based; Item takes an index, a name or a full name.</summary>
    Public Class Documents
        Implements IEnumerable

        Private ReadOnly _app As Application
        Friend ReadOnly List As New List(Of Document)

        Friend Sub New(ByVal app As Application)
            _app = app
        End Sub

        Default Public ReadOnly Property Item(ByVal NameOrIndex As Object) As Document
            Get
                If TypeOf NameOrIndex Is String AndAlso Not IsNumeric(NameOrIndex) Then
                    Dim key = CStr(NameOrIndex)
                    Dim d = List.FirstOrDefault(Function(x) String.Equals(x.Name, key, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.FullName, key, StringComparison.OrdinalIgnoreCase))
                    If d Is Nothing Then Throw New COMException("Invalid document identifier.", &H86DB0839)
                    Return d
                End If
                Dim i = CInt(NameOrIndex)
                If i < 1 OrElse i > List.Count Then Throw New COMException("Invalid document identifier.", &H86DB0839)
                Return List(i - 1)
            End Get
        End Property

        Public ReadOnly Property ItemFromID(ByVal nID As Integer) As Document
            Get
                Dim d = List.FirstOrDefault(Function(x) x.ID = nID)
                If d Is Nothing Then Throw New COMException("Invalid document identifier.", &H86DB0839)
                Return d
            End Get
        End Property

        ''' <summary>A new drawing: from a template file when one is named (its DocumentCreated fires), else blank.</summary>
        Public Function Add(ByVal FileName As String) As Document
            Dim doc As Document
            If String.IsNullOrEmpty(FileName) Then
                doc = New Document(_app, "Drawing" & (_app.NextDocumentNumber()).ToString(CultureInfo.InvariantCulture) & ".vsd", "", 1)
                doc.Pages.Add()
            Else
                doc = VisioFile.Load(_app, ResolvePath(FileName))
                doc._type = 1
                doc.SetName("Drawing" & _app.NextDocumentNumber().ToString(CultureInfo.InvariantCulture) & ".vsd", "")
            End If
            Register(doc)
            _app.DocumentAdded(doc, VisEventCodes.visEvtCodeDocCreate)
            Return doc
        End Function

        ''' <summary>Opens a file of the stand-in's format; visOpenDocked docks a stencil in the active window.</summary>
        Public Function OpenEx(ByVal FileName As String, ByVal Flags As Short) As Document
            Dim path = ResolvePath(FileName)
            Dim open = List.FirstOrDefault(Function(x) String.Equals(x.FullName, path, StringComparison.OrdinalIgnoreCase))
            If open IsNot Nothing Then Return open
            Dim doc = VisioFile.Load(_app, path)
            Register(doc)
            _app.DocumentAdded(doc, VisEventCodes.visEvtCodeDocOpen)
            If doc._type = 2 AndAlso (Flags And VisOpenSaveArgs.visOpenDocked) <> 0 AndAlso _app.ActiveWindow IsNot Nothing Then
                _app.ActiveWindow.DockStencil(doc)
            End If
            Return doc
        End Function

        Private Function ResolvePath(ByVal fileName As String) As String
            Dim p = fileName.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
            If File.Exists(p) Then Return System.IO.Path.GetFullPath(p)
            For Each folder In _app.SearchFolders
                Dim candidate = System.IO.Path.Combine(folder, System.IO.Path.GetFileName(p))
                If File.Exists(candidate) Then Return System.IO.Path.GetFullPath(candidate)
            Next
            Throw New COMException("File not found: " & fileName, &H86DB03E8)
        End Function

        Private Sub Register(ByVal doc As Document)
            doc._id = _app.NextDocumentId()
            List.Add(doc)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A drawing (1), stencil (2) or template (3) document.</summary>
    Public Class Document
        Private ReadOnly _app As Application
        Friend _id As Integer
        Private _name As String
        Private _path As String
        Friend _type As Short
        Friend _closed As Boolean
        Private _title As String = ""
        Private _company As String = ""
        Private ReadOnly _pages As Pages
        Private ReadOnly _masters As Masters
        Private ReadOnly _sheet As Shape
        Private ReadOnly _events As EventList

        Friend Sub New(ByVal app As Application, ByVal name As String, ByVal folder As String, ByVal type As Short)
            _app = app
            _name = name
            _path = folder
            _type = type
            _pages = New Pages(Me)
            _masters = New Masters(Me)
            _sheet = New Shape() With {._app = app, ._document = Me}
            _events = New EventList(app, Me)
        End Sub

        Friend Sub SetName(ByVal name As String, ByVal folder As String)
            _name = name
            _path = folder
        End Sub

        Public ReadOnly Property Application() As Application
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property ID() As Integer
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Index() As Short
            Get
                Return CShort(_app.Documents.List.IndexOf(Me) + 1)
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property FullName() As String
            Get
                Return If(_path.Length = 0, _name, System.IO.Path.Combine(_path, _name))
            End Get
        End Property

        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
            End Set
        End Property

        Public Property Company() As String
            Get
                Return _company
            End Get
            Set(ByVal value As String)
                _company = value
            End Set
        End Property

        Public ReadOnly Property Type() As Short
            Get
                Return _type
            End Get
        End Property

        ''' <summary>visStatNormal (0), or visStatClosed (8) once the document is closed.</summary>
        Public ReadOnly Property Stat() As Short
            Get
                Return If(_closed, CShort(8), CShort(0))
            End Get
        End Property

        Public ReadOnly Property Pages() As Pages
            Get
                Return _pages
            End Get
        End Property

        Public ReadOnly Property Masters() As Masters
            Get
                Return _masters
            End Get
        End Property

        ''' <summary>The document's colour table (Visio's first eight colours).</summary>
        Public ReadOnly Property Colors() As Colors
            Get
                Return New Colors()
            End Get
        End Property

        Public ReadOnly Property DocumentSheet() As Shape
            Get
                Return _sheet
            End Get
        End Property

        Public ReadOnly Property EventList() As EventList
            Get
                Return _events
            End Get
        End Property

        ''' <summary>Closes the document: BeforeDocumentClose, then it is gone with its windows.</summary>
        Public Sub Close()
            If _closed Then Return
            _app.CloseDocument(Me)
        End Sub

        ''' <summary>Writes the document in the stand-in's format and takes the new name.</summary>
        Public Function SaveAs(ByVal FileName As String) As Short
            Dim full = System.IO.Path.GetFullPath(FileName)
            VisioFile.Save(Me, full)
            SetName(System.IO.Path.GetFileName(full), System.IO.Path.GetDirectoryName(full))
            _app.Fire(VisEventCodes.visEvtCodeDocSaveAs, Me, Me, Me)
            Return 0
        End Function

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

    ''' <summary>The pages of a document, 1-based.</summary>
    Public Class Pages
        Implements IEnumerable

        Private ReadOnly _doc As Document
        Friend ReadOnly List As New List(Of Page)
        Private _nextId As Integer

        Friend Sub New(ByVal doc As Document)
            _doc = doc
        End Sub

        Public ReadOnly Property Count() As Short
            Get
                Return CShort(List.Count)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal NameOrIndex As Object) As Page
            Get
                Dim p As Page
                If TypeOf NameOrIndex Is String AndAlso Not IsNumeric(NameOrIndex) Then
                    p = List.FirstOrDefault(Function(x) x.Name = CStr(NameOrIndex))
                Else
                    Dim i = CInt(NameOrIndex)
                    p = If(i >= 1 AndAlso i <= List.Count, List(i - 1), Nothing)
                End If
                If p Is Nothing Then Throw New COMException("Invalid page identifier.", &H86DB0839)
                Return p
            End Get
        End Property

        Public ReadOnly Property ItemU(ByVal NameOrIndex As Object) As Page
            Get
                Return Item(NameOrIndex)
            End Get
        End Property

        Public ReadOnly Property ItemFromID(ByVal nID As Integer) As Page
            Get
                Dim p = List.FirstOrDefault(Function(x) x.ID = nID)
                If p Is Nothing Then Throw New COMException("Invalid page identifier.", &H86DB0839)
                Return p
            End Get
        End Property

        ''' <summary>Adds a foreground page and announces PageAdded.</summary>
        Public Function Add() As Page
            Dim page = NewPage("Page-" & (List.Count + 1).ToString(CultureInfo.InvariantCulture))
            _doc.Application.Undo_Record(Sub() List.Remove(page), Sub() List.Add(page))
            _doc.Application.Fire(VisEventCodes.visEvtAdd + VisEventCodes.visEvtPage, _doc, page, _doc)
            Return page
        End Function

        ''' <summary>A page made without announcing it (loading a file).</summary>
        Friend Function NewPage(ByVal name As String) As Page
            _nextId += 1
            Dim page As New Page(_doc, _nextId - 1, name)
            List.Add(page)
            Return page
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A page: its shapes, its page sheet and its layers.</summary>
    Public Class Page
        Private ReadOnly _doc As Document
        Private ReadOnly _id As Integer
        Private _name As String
        Friend _pageType As Short = 1
        Friend ReadOnly _shapes As New List(Of Shape)
        Friend ReadOnly _layers As New List(Of Layer)
        Private ReadOnly _sheet As Shape
        Private _nextShapeId As Integer = 1

        Friend Sub New(ByVal doc As Document, ByVal id As Integer, ByVal name As String)
            _doc = doc
            _id = id
            _name = name
            _sheet = New Shape() With {._app = doc.Application, ._document = doc, ._page = Me}
        End Sub

        Public ReadOnly Property Application() As Application
            Get
                Return _doc.Application
            End Get
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return _doc
            End Get
        End Property

        Public ReadOnly Property ID() As Integer
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Index() As Short
            Get
                Return CShort(_doc.Pages.List.IndexOf(Me) + 1)
            End Get
        End Property

        ''' <summary>The page's name; renaming announces PageChanged.</summary>
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If value = _name Then Return
                Dim old = _name
                _name = value
                _doc.Application.Undo_Record(Sub() _name = old, Sub() _name = value)
                _doc.Application.Fire(VisEventCodes.visEvtMod + VisEventCodes.visEvtPage, Me, Me, _doc)
            End Set
        End Property

        ''' <summary>visTypeForeground (1), visTypeBackground (2) or visTypeMarkup (3).</summary>
        Public ReadOnly Property Type() As Short
            Get
                Return _pageType
            End Get
        End Property

        Public ReadOnly Property Shapes() As Shapes
            Get
                Return New Shapes(_shapes, Me, Nothing)
            End Get
        End Property

        Public ReadOnly Property PageSheet() As Shape
            Get
                Return _sheet
            End Get
        End Property

        Public ReadOnly Property Layers() As Layers
            Get
                Return New Layers(Me)
            End Get
        End Property

        ''' <summary>Every shape of the page, sub-shapes included.</summary>
        Friend Function AllShapes() As List(Of Shape)
            Return IVShape.WithSubShapes(_shapes)
        End Function

        Friend Function NextShapeId() As Integer
            _nextShapeId += 1
            Return _nextShapeId - 1
        End Function

        ''' <summary>
        ''' Drops a master (or a copy of a shape) at x, y: the document's own copy of a stencil's
        ''' master is made (MasterAdded) the first time, and the new shape is announced (ShapeAdded).
        ''' </summary>
        Public Function Drop(ByVal ObjectToDrop As Object, ByVal xPos As Double, ByVal yPos As Double) As Shape
            Dim dropped As Shape = Nothing
            Application.RunOperation(Sub() dropped = DropNow(ObjectToDrop, xPos, yPos))
            Return dropped
        End Function

        Private Function DropNow(ByVal ObjectToDrop As Object, ByVal xPos As Double, ByVal yPos As Double) As Shape
            Dim source As Shape
            Dim master As Master = Nothing
            If TypeOf ObjectToDrop Is Master Then
                master = _doc.Masters.LocalCopyOf(DirectCast(ObjectToDrop, Master))
                source = master.MasterShape
            ElseIf TypeOf ObjectToDrop Is Shape Then
                source = DirectCast(ObjectToDrop, Shape)
                master = source.Master
            Else
                Throw New COMException("Inappropriate source object for this action.", &H86DB0898)
            End If
            Dim shape = CopyShape(source, Nothing)
            shape._master = master
            If master IsNot Nothing Then shape._name = UniqueName(master.NameU, shape)
            Dim x, y As Double
            x = shape.Cells("PinX").ResultIU
            y = shape.Cells("PinY").ResultIU
            shape.EnsureCell("PinX").SetFormula(VisioFormula.FormatNumber(xPos), False)
            shape.EnsureCell("PinY").SetFormula(VisioFormula.FormatNumber(yPos), False)
            If shape._oneD Then
                For Each n In {"BeginX", "EndX"}
                    shape.EnsureCell(n).SetFormula(VisioFormula.FormatNumber(shape.Cells(n).ResultIU + xPos - x), False)
                Next
                For Each n In {"BeginY", "EndY"}
                    shape.EnsureCell(n).SetFormula(VisioFormula.FormatNumber(shape.Cells(n).ResultIU + yPos - y), False)
                Next
            End If
            AddShape(shape)
            Return shape
        End Function

        ''' <summary>Draws a rectangle shape between two corners.</summary>
        Public Function DrawRectangle(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Shape
            Dim shape = NewDrawnShape()
            For Each cell In {New Object() {"Width", Math.Abs(x2 - x1)}, New Object() {"Height", Math.Abs(y2 - y1)}, New Object() {"PinX", (x1 + x2) / 2}, New Object() {"PinY", (y1 + y2) / 2}}
                shape.EnsureCell(CStr(cell(0))).SetFormula(VisioFormula.FormatNumber(CDbl(cell(1))), False)
            Next
            shape.EnsureCell("LocPinX").SetFormula("Width*0.5", False)
            shape.EnsureCell("LocPinY").SetFormula("Height*0.5", False)
            AddShape(shape)
            Return shape
        End Function

        ''' <summary>Draws a 1-D line from one point to another.</summary>
        Public Function DrawLine(ByVal xBegin As Double, ByVal yBegin As Double, ByVal xEnd As Double, ByVal yEnd As Double) As Shape
            Dim shape = NewDrawnShape()
            shape._oneD = True
            For Each cell In {New Object() {"BeginX", xBegin}, New Object() {"BeginY", yBegin}, New Object() {"EndX", xEnd}, New Object() {"EndY", yEnd},
                              New Object() {"PinX", (xBegin + xEnd) / 2}, New Object() {"PinY", (yBegin + yEnd) / 2},
                              New Object() {"Width", Math.Sqrt((xEnd - xBegin) ^ 2 + (yEnd - yBegin) ^ 2)}, New Object() {"Angle", Math.Atan2(yEnd - yBegin, xEnd - xBegin)}}
                shape.EnsureCell(CStr(cell(0))).SetFormula(VisioFormula.FormatNumber(CDbl(cell(1))), False)
            Next
            shape.EnsureCell("LocPinX").SetFormula("Width*0.5", False)
            AddShape(shape)
            Return shape
        End Function

        Private Function NewDrawnShape() As Shape
            Dim shape As New Shape() With {._app = _doc.Application, ._document = _doc, ._page = Me, ._id = NextShapeId()}
            shape._name = shape.NameID
            Return shape
        End Function

        ''' <summary>Places a shape made elsewhere on the page and announces it.</summary>
        Friend Sub AddShape(ByVal shape As Shape)
            _shapes.Add(shape)
            Application.Undo_Record(Sub()
                                        _shapes.Remove(shape)
                                        shape._deleted = True
                                        Application.Selections_Remove(New List(Of Shape) From {shape})
                                    End Sub,
                                    Sub()
                                        shape._deleted = False
                                        _shapes.Add(shape)
                                    End Sub)
            Application.Fire(VisEventCodes.visEvtAdd + VisEventCodes.visEvtShape, _doc, shape, _doc)
        End Sub

        ''' <summary>A shape's name as Visio gives it: the base name, or "Base.ID" once it is taken.</summary>
        Friend Function UniqueName(ByVal baseName As String, ByVal shape As Shape) As String
            If baseName.Length = 0 OrElse baseName.StartsWith("Sheet.") Then Return shape.NameID
            If AllShapes().Any(Function(s) s IsNot shape AndAlso s.Name = baseName) Then Return baseName & "." & shape.ID.ToString(CultureInfo.InvariantCulture)
            Return baseName
        End Function

        ''' <summary>A copy of a shape (cells, sections, sub-shapes) with new IDs on this page.</summary>
        Friend Function CopyShape(ByVal source As IVShape, ByVal parent As Shape) As Shape
            Dim shape As New Shape() With {._app = _doc.Application, ._document = _doc, ._page = Me, ._parentShape = parent, ._id = NextShapeId()}
            shape._name = UniqueName(source._name, shape)
            shape._master = source._master
            shape.CopySheetFrom(source)
            For Each child In source._subShapes
                shape._subShapes.Add(CopyShape(child, shape))
            Next
            Return shape
        End Function

        ''' <summary>
        ''' Deletes shapes as Visio does: BeforeSelectionDelete with the selection, then for each
        ''' shape its glue (ConnectionsDeleted) and BeforeShapeDelete, then they are gone.
        ''' </summary>
        Friend Sub DeleteShapes(ByVal shapes As List(Of Shape))
            Dim app = Application
            app.Fire(VisEventCodes.visEvtCodeBefSelDel, _doc, New Selection(app, Me, shapes), _doc)
            For Each s In shapes
                Dim glue = s._connects.ToList()
                glue.AddRange(AllShapes().SelectMany(Function(o) o._connects).Where(Function(c) c.ToSheet Is s))
                s.Unglue(glue)
                app.Fire(VisEventCodes.visEvtDel + VisEventCodes.visEvtShape, _doc, s, _doc)
                Dim owner = If(s._parentShape IsNot Nothing, s._parentShape._subShapes, _shapes)
                Dim index = owner.IndexOf(s)
                owner.Remove(s)
                s._deleted = True
                Dim removed = s
                app.Undo_Record(Sub()
                                    removed._deleted = False
                                    owner.Insert(Math.Min(index, owner.Count), removed)
                                End Sub,
                                Sub()
                                    owner.Remove(removed)
                                    removed._deleted = True
                                End Sub)
            Next
            app.Selections_Remove(shapes)
        End Sub

        ''' <summary>Deletes the page as one operation (one undo step), announcing BeforePageDelete first.</summary>
        Public Sub Delete(ByVal fRenumberPages As Short)
            ' The fRenumberPages argument is ignored here, so no page is renamed; Visio renumbers
            ' the remaining pages when it is nonzero.
            Dim app = Application
            app.RunOperation(Sub()
                                 app.Fire(VisEventCodes.visEvtDel + VisEventCodes.visEvtPage, _doc, Me, _doc)
                                 Dim index = _doc.Pages.List.IndexOf(Me)
                                 _doc.Pages.List.Remove(Me)
                                 app.Undo_Record(Sub() _doc.Pages.List.Insert(index, Me), Sub() _doc.Pages.List.Remove(Me))
                                 app.PageDeleted(Me)
                             End Sub)
        End Sub

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

    ''' <summary>The masters of a document, 1-based.</summary>
    Public Class Masters
        Implements IEnumerable

        Private ReadOnly _doc As Document
        Friend ReadOnly List As New List(Of Master)

        Friend Sub New(ByVal doc As Document)
            _doc = doc
        End Sub

        Default Public ReadOnly Property Item(ByVal NameOrIndex As Object) As Master
            Get
                Dim m As Master
                If TypeOf NameOrIndex Is String AndAlso Not IsNumeric(NameOrIndex) Then
                    m = List.FirstOrDefault(Function(x) x.Name = CStr(NameOrIndex) OrElse x.NameU = CStr(NameOrIndex))
                Else
                    Dim i = CInt(NameOrIndex)
                    m = If(i >= 1 AndAlso i <= List.Count, List(i - 1), Nothing)
                End If
                If m Is Nothing Then Throw New COMException("Object name not found.", &H86DB0839)
                Return m
            End Get
        End Property

        Public ReadOnly Property ItemU(ByVal NameUOrIndex As Object) As Master
            Get
                Return Item(NameUOrIndex)
            End Get
        End Property

        ''' <summary>A master made without announcing it (loading a file).</summary>
        Friend Function NewMaster(ByVal name As String) As Master
            Dim m As New Master(_doc, List.Count + 1, name)
            List.Add(m)
            Return m
        End Function

        ''' <summary>The document's own copy of a stencil's master, made and announced (MasterAdded) once.</summary>
        Friend Function LocalCopyOf(ByVal master As Master) As Master
            If master.Document Is _doc Then Return master
            Dim local = List.FirstOrDefault(Function(m) m.NameU = master.NameU)
            If local IsNot Nothing Then Return local
            local = NewMaster(master.NameU)
            local.CopyFrom(master)
            _doc.Application.Fire(VisEventCodes.visEvtAdd + VisEventCodes.visEvtMaster, _doc, local, _doc)
            Return local
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A master: the shape it drops, its names and its icon.</summary>
    Public Class Master
        Private ReadOnly _doc As Document
        Private ReadOnly _id As Integer
        Private _name As String
        Private _matchByName As Boolean
        Friend ReadOnly _shapes As New List(Of Shape)
        Private _openedFrom As Master
        Private _nextShapeId As Integer = 1

        Friend Sub New(ByVal doc As Document, ByVal id As Integer, ByVal name As String)
            _doc = doc
            _id = id
            _name = name
        End Sub

        Public ReadOnly Property Application() As Application
            Get
                Return _doc.Application
            End Get
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return _doc
            End Get
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' Here NameU and Name read and write the same field, so setting either one changes both;
        ''' Visio keeps a master's local name and its universal name apart.
        ''' </summary>
        Public Property NameU() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public Property MatchByName() As Short
            Get
                Return If(_matchByName, CShort(-1), CShort(0))
            End Get
            Set(ByVal value As Short)
                _matchByName = value <> 0
            End Set
        End Property

        Public ReadOnly Property Shapes() As Shapes
            Get
                Return New Shapes(_shapes, Nothing, Nothing)
            End Get
        End Property

        ''' <summary>The shape a drop copies: the master's first (top-level) shape.</summary>
        Friend ReadOnly Property MasterShape() As Shape
            Get
                If _shapes.Count = 0 Then Throw New COMException("The master has no shape.", &H86DB0898)
                Return _shapes(0)
            End Get
        End Property

        Friend Function AllShapes() As List(Of Shape)
            Return IVShape.WithSubShapes(_shapes)
        End Function

        ''' <summary>A new shape of this master (loading a file, or copying another master).</summary>
        Friend Function NewShape(ByVal parent As Shape) As Shape
            Dim shape As New Shape() With {._app = _doc.Application, ._document = _doc, ._ownerMaster = Me, ._parentShape = parent, ._id = _nextShapeId, ._master = Me}
            _nextShapeId += 1
            shape._name = shape.NameID
            If parent Is Nothing Then _shapes.Add(shape) Else parent._subShapes.Add(shape)
            Return shape
        End Function

        Friend Sub CopyFrom(ByVal other As Master)
            _shapes.Clear()
            _nextShapeId = 1
            Dim copy As Action(Of Shape, Shape) = Nothing
            copy = Sub(src, parent)
                       Dim s = NewShape(parent)
                       s._name = src._name
                       s.CopySheetFrom(src)
                       For Each child In src._subShapes
                           copy(child, s)
                       Next
                   End Sub
            For Each s In other._shapes
                copy(s, Nothing)
            Next
        End Sub

        ''' <summary>An editable copy of the master; Close applies the edits to this master.</summary>
        Public Function Open() As Master
            Dim copy As New Master(_doc, _id, _name) With {._openedFrom = Me}
            copy.CopyFrom(Me)
            Return copy
        End Function

        Public Sub Close()
            If _openedFrom Is Nothing Then Throw New COMException("The master is not open for editing.", &H86DB0898)
            _openedFrom.CopyFrom(Me)
            _openedFrom = Nothing
        End Sub

        ''' <summary>Writes the master's icon: blank art here, a 32 x 32 bitmap.</summary>
        Public Sub ExportIcon(ByVal FileName As String, ByVal Flags As Short, Optional ByVal TransparentRGB As Object = Nothing)
            ' The Flags argument is ignored and the file is always a blank 32 x 32 bitmap filled
            ' with the TransparentRGB colour (white when none is given), where Visio exports the
            ' master's actual icon.
            Using bmp As New System.Drawing.Bitmap(32, 32)
                Using g = System.Drawing.Graphics.FromImage(bmp)
                    Dim back = TryCast(TransparentRGB, Color)
                    g.Clear(If(back Is Nothing, System.Drawing.Color.White, System.Drawing.Color.FromArgb(back.Red, back.Green, back.Blue)))
                End Using
                bmp.Save(FileName, System.Drawing.Imaging.ImageFormat.Bmp)
            End Using
        End Sub

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

    ''' <summary>A document's colour table, 0-based.</summary>
    Public Class Colors
        Private Shared ReadOnly Table As Integer() = {&H0, &HFFFFFF, &HFF0000, &HFF00, &HFF, &HFFFF00, &HFF00FF, &HFFFF}

        Default Public ReadOnly Property Item(ByVal lIndex As Short) As Color
            Get
                ' This stub's table holds only eight colours, so an index outside 0 to 7 throws an
                ' IndexOutOfRangeException from the array, where Visio reports a bad index as a
                ' COM error.
                Return New Color(Table(lIndex))
            End Get
        End Property
    End Class

    ''' <summary>A colour of a document's colour table.</summary>
    Public Class Color
        Private ReadOnly _rgb As Integer

        Friend Sub New(ByVal rgb As Integer)
            _rgb = rgb
        End Sub

        Public ReadOnly Property Red() As Short
            Get
                Return CShort((_rgb >> 16) And &HFF)
            End Get
        End Property

        Public ReadOnly Property Green() As Short
            Get
                Return CShort((_rgb >> 8) And &HFF)
            End Get
        End Property

        Public ReadOnly Property Blue() As Short
            Get
                Return CShort(_rgb And &HFF)
            End Get
        End Property
    End Class

    ''' <summary>The shapes of a page, a group or a master, 1-based.</summary>
    Public Class Shapes
        Implements IEnumerable

        Private ReadOnly _list As List(Of Shape)
        Private ReadOnly _page As Page
        Private ReadOnly _parent As Shape

        Friend Sub New(ByVal list As List(Of Shape), ByVal page As Page, ByVal parent As Shape)
            _list = list
            _page = page
            _parent = parent
        End Sub

        Public ReadOnly Property Count() As Short
            Get
                Return CShort(_list.Count)
            End Get
        End Property

        ''' <summary>By index, by name, or by "*" and a unique ID.</summary>
        Default Public ReadOnly Property Item(ByVal NameOrIndex As Object) As Shape
            Get
                Dim s As Shape = Nothing
                If TypeOf NameOrIndex Is String AndAlso Not IsNumeric(NameOrIndex) Then
                    Dim key = CStr(NameOrIndex)
                    Dim scope As IEnumerable(Of Shape) = _list
                    If _page IsNot Nothing Then scope = _page.AllShapes()
                    If key.StartsWith("*") Then
                        Dim guid = key.Substring(1)
                        s = scope.FirstOrDefault(Function(x) guid.Length > 0 AndAlso String.Equals(x._guid, guid, StringComparison.OrdinalIgnoreCase))
                    Else
                        s = _list.FirstOrDefault(Function(x) x.Name = key OrElse x.NameID = key)
                        If s Is Nothing Then s = scope.FirstOrDefault(Function(x) x.NameID = key)
                    End If
                Else
                    Dim i = CInt(NameOrIndex)
                    If i >= 1 AndAlso i <= _list.Count Then s = _list(i - 1)
                End If
                If s Is Nothing Then Throw New COMException("Object name not found.", &H86DB0839)
                Return s
            End Get
        End Property

        Public ReadOnly Property ItemU(ByVal NameUOrIndex As Object) As Shape
            Get
                Return Item(NameUOrIndex)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
