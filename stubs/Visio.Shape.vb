' Stand-in for Visio's shapes (Microsoft.Office.Interop.Visio.IVShape/Shape): the sheet of a shape,
' page, master shape or document, its sub-shapes, glue and geometry.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Visio

    ''' <summary>A shape, or the sheet of a page or document. Everything Visio's IVShape does here.</summary>
    Public Class IVShape
        Friend _app As Application
        Friend _document As Document
        Friend _page As Page
        Friend _ownerMaster As Master
        Friend _parentShape As Shape
        Friend _id As Integer
        Friend _name As String = ""
        Friend _text As String = ""
        Friend _guid As String = ""
        Friend _oneD As Boolean
        Friend _master As Master
        Friend _deleted As Boolean
        Private _gluing As Boolean
        Friend ReadOnly _sections As New Dictionary(Of Short, SheetSection)
        Friend ReadOnly _subShapes As New List(Of Shape)
        Friend ReadOnly _connects As New List(Of Connect)
        Friend ReadOnly _layers As New List(Of Layer)
        Private ReadOnly _misc As New Dictionary(Of String, SheetRow)

        Friend ReadOnly Property Self() As Shape
            Get
                Return DirectCast(Me, Shape)
            End Get
        End Property

        Public ReadOnly Property Application() As Application
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return _document
            End Get
        End Property

        Public ReadOnly Property ContainingPage() As Page
            Get
                Return _page
            End Get
        End Property

        Public ReadOnly Property ContainingPageID() As Integer
            Get
                Return If(_page Is Nothing, -1, _page.ID)
            End Get
        End Property

        Public ReadOnly Property ContainingMaster() As Master
            Get
                Return _ownerMaster
            End Get
        End Property

        ''' <summary>The group shape, the page or the master that holds this shape.</summary>
        Public ReadOnly Property Parent() As Object
            Get
                If _parentShape IsNot Nothing Then Return _parentShape
                If _page IsNot Nothing Then Return _page
                Return _ownerMaster
            End Get
        End Property

        Public ReadOnly Property Master() As Master
            Get
                Return _master
            End Get
        End Property

        Public ReadOnly Property ID() As Integer
            Get
                Return _id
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
        ''' Name and NameU read and write one field, so the local and universal names of a shape
        ''' never differ in this stub, unlike Visio, which keeps a separate universal name that
        ''' setting Name does not change.
        ''' </summary>
        Public Property NameU() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public ReadOnly Property NameID() As String
            Get
                Return "Sheet." & _id.ToString(CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                Dim old = _text
                _text = If(value, "")
                If old <> _text Then
                    _app.Undo_Record(Sub() _text = old, Sub() _text = value)
                    _app.Fire(VisEventCodes.visEvtMod + VisEventCodes.visEvtText, Self, Self, _document)
                End If
            End Set
        End Property

        Public ReadOnly Property Characters() As Characters
            Get
                Return New Characters(Self)
            End Get
        End Property

        Public Property OneD() As Integer
            Get
                Return If(_oneD, -1, 0)
            End Get
            Set(ByVal value As Integer)
                ' Setting OneD here only flips the flag. No Begin or End cells and no 1-D formulas
                ' are added, unlike Visio, which converts the shape's sheet when the property
                ' changes.
                _oneD = value <> 0
            End Set
        End Property

        ''' <summary>visStatNormal (0), or visStatDeleted (8) once the shape is deleted.</summary>
        Public ReadOnly Property Stat() As Short
            Get
                Return If(_deleted, CShort(8), CShort(0))
            End Get
        End Property

        ''' <summary>visGetGUID gives "" until a unique ID was made; visGetOrMakeGUID makes one.</summary>
        Public ReadOnly Property UniqueID(ByVal fUniqueID As Short) As String
            Get
                ' A visDeleteGUID request falls through and returns the existing ID unchanged in
                ' this stub, unlike Visio, which removes the shape's unique ID for that flag.
                If _guid.Length = 0 AndAlso fUniqueID = VisUniqueIDArgs.visGetOrMakeGUID Then
                    _guid = Guid.NewGuid().ToString("B").ToUpperInvariant()
                End If
                Return _guid
            End Get
        End Property

        Public ReadOnly Property Shapes() As Shapes
            Get
                Return New Shapes(_subShapes, Nothing, Self)
            End Get
        End Property

        ''' <summary>The glue from this shape to others.</summary>
        Public ReadOnly Property Connects() As Connects
            Get
                Return New Connects(_connects, Self)
            End Get
        End Property

        ''' <summary>The glue from other shapes to this one.</summary>
        Public ReadOnly Property FromConnects() As Connects
            Get
                Dim list As New List(Of Connect)
                If _page IsNot Nothing Then
                    For Each s In _page.AllShapes()
                        list.AddRange(s._connects.Where(Function(c) c.ToSheet Is Me))
                    Next
                End If
                Return New Connects(list, Self)
            End Get
        End Property

        Public ReadOnly Property Hyperlinks() As Hyperlinks
            Get
                Return New Hyperlinks(Self)
            End Get
        End Property

        Public ReadOnly Property LayerCount() As Short
            Get
                Return CShort(_layers.Count)
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal nIndex As Short) As Layer
            Get
                Return _layers(nIndex - 1)
            End Get
        End Property

#Region "Cells"

        ''' <summary>
        ''' fExistsLocally is ignored here, so a cell counts as present whenever the name resolves.
        ''' In Visio, a nonzero flag makes cells that are only inherited from a master or style
        ''' count as missing.
        ''' </summary>
        Public ReadOnly Property CellExistsU(ByVal localeIndependentCellName As String, ByVal fExistsLocally As Short) As Short
            Get
                Return If(TryCell(localeIndependentCellName) IsNot Nothing, CShort(-1), CShort(0))
            End Get
        End Property

        ''' <summary>
        ''' The name is handed on unchanged as a universal name, so localized cell names are not
        ''' recognised in this stub, unlike Visio, which parses local names in the user-interface
        ''' language.
        ''' </summary>
        Public ReadOnly Property Cells(ByVal localeSpecificCellName As String) As Cell
            Get
                Return CellsU(localeSpecificCellName)
            End Get
        End Property

        Public ReadOnly Property CellsU(ByVal localeIndependentCellName As String) As Cell
            Get
                Dim c = TryCell(localeIndependentCellName)
                If c Is Nothing Then Throw New COMException("Unexpected end of file.", &H86DB089A)
                Return c
            End Get
        End Property

        Public ReadOnly Property CellsSRC(ByVal Section As Short, ByVal Row As Short, ByVal Column As Short) As Cell
            Get
                Dim r = RowAt(Section, Row, Section = VisSectionIndices.visSectionObject)
                If r Is Nothing Then Throw New COMException("Unexpected end of file.", &H86DB089A)
                Return CellOf(Section, r, Column)
            End Get
        End Property

        Public ReadOnly Property CellsSRCExists(ByVal Section As Short, ByVal Row As Short, ByVal Column As Short, ByVal fExistsLocally As Short) As Short
            Get
                If Section = VisSectionIndices.visSectionObject Then Return -1
                Return If(RowAt(Section, Row, False) IsNot Nothing, CShort(-1), CShort(0))
            End Get
        End Property

        Public ReadOnly Property SectionExists(ByVal Section As Short, ByVal fExistsLocally As Short) As Short
            Get
                Return If(Section = VisSectionIndices.visSectionObject OrElse _sections.ContainsKey(Section), CShort(-1), CShort(0))
            End Get
        End Property

        Public ReadOnly Property RowExists(ByVal Section As Short, ByVal Row As Short, ByVal fExistsLocally As Short) As Short
            Get
                Return If(RowAt(Section, Row, False) IsNot Nothing, CShort(-1), CShort(0))
            End Get
        End Property

        Public ReadOnly Property RowCount(ByVal Section As Short) As Short
            Get
                Dim s As SheetSection = Nothing
                Return If(_sections.TryGetValue(Section, s), CShort(s.Rows.Count), CShort(0))
            End Get
        End Property

        Public Function AddSection(ByVal Section As Short) As Short
            If Not _sections.ContainsKey(Section) Then _sections(Section) = New SheetSection()
            Return Section
        End Function

        ''' <summary>Adds a row at that index (visRowLast or past the end: at the end); returns its index.</summary>
        Public Function AddRow(ByVal Section As Short, ByVal Row As Short, ByVal RowTag As Short) As Short
            ' RowTag is ignored by both AddRow and AddNamedRow, so every new row is a plain row.
            ' In Visio, the tag sets the row type, such as a geometry row's kind.
            Return InsertRow(Section, Row, "")
        End Function

        Public Function AddNamedRow(ByVal Section As Short, ByVal RowName As String, ByVal RowTag As Short) As Short
            Return InsertRow(Section, -2, RowName)
        End Function

        Public Sub DeleteRow(ByVal Section As Short, ByVal Row As Short)
            Dim s As SheetSection = Nothing
            If _sections.TryGetValue(Section, s) AndAlso Row >= 0 AndAlso Row < s.Rows.Count Then s.Rows.RemoveAt(Row)
        End Sub

        Private Function InsertRow(ByVal section As Short, ByVal index As Integer, ByVal name As String) As Short
            AddSection(section)
            Dim s = _sections(section)
            If name.Length > 0 AndAlso s.Rows.Any(Function(r) r.Name = name) Then Throw New COMException("A row of that name exists already.", &H86DB0898)
            Dim row As New SheetRow With {.Name = name}
            If index < 0 OrElse index >= s.Rows.Count Then
                s.Rows.Add(row)
                Return CShort(s.Rows.Count - 1)
            End If
            s.Rows.Insert(index, row)
            Return CShort(index)
        End Function

        Friend Function RowIndexOf(ByVal section As Short, ByVal row As SheetRow) As Integer
            If section = VisSectionIndices.visSectionObject Then
                For Each pair In _misc
                    If pair.Value Is row Then Return CellNames.MiscRow
                Next
            End If
            Dim s As SheetSection = Nothing
            If _sections.TryGetValue(section, s) Then Return s.Rows.IndexOf(row)
            Return -1
        End Function

        Private Function RowAt(ByVal section As Short, ByVal row As Integer, ByVal create As Boolean) As SheetRow
            Dim s As SheetSection = Nothing
            If Not _sections.TryGetValue(section, s) Then
                If Not create Then Return Nothing
                s = New SheetSection()
                _sections(section) = s
            End If
            If row < 0 Then Return Nothing
            While create AndAlso s.Rows.Count <= row
                s.Rows.Add(New SheetRow())
            End While
            Return If(row < s.Rows.Count, s.Rows(row), Nothing)
        End Function

        Private Function CellOf(ByVal section As Short, ByVal row As SheetRow, ByVal column As Short) As Cell
            Dim c As Cell = Nothing
            If Not row.Cells.TryGetValue(column, c) Then
                c = New Cell(Self, section, row, column)
                row.Cells(column) = c
            End If
            Return c
        End Function

        ''' <summary>The cell of that universal name, or Nothing where the shape has none.</summary>
        Friend Function TryCell(ByVal name As String) As Cell
            Dim a As CellNames.Address
            If Not CellNames.TryParse(name, a) Then Return Nothing
            Return Resolve(a, False)
        End Function

        ''' <summary>The cell of that name, made with its row where it is missing (loading a file).</summary>
        Friend Function EnsureCell(ByVal name As String) As Cell
            Dim a As CellNames.Address
            If Not CellNames.TryParse(name, a) Then Throw New COMException("No cell is named " & name, &H86DB089A)
            Return Resolve(a, True)
        End Function

        Private Function Resolve(ByVal a As CellNames.Address, ByVal create As Boolean) As Cell
            If a.MiscName IsNot Nothing Then
                Dim row As SheetRow = Nothing
                If Not _misc.TryGetValue(a.MiscName, row) Then
                    If Not create AndAlso Not CellNames.EventCells.Contains(a.MiscName) Then Return Nothing
                    row = New SheetRow With {.Name = a.MiscName}
                    _misc(a.MiscName) = row
                End If
                Return CellOf(a.Section, row, 0)
            End If
            If a.Section = VisSectionIndices.visSectionObject Then Return CellOf(a.Section, RowAt(a.Section, a.RowIndex, True), a.Column)
            If a.RowName IsNot Nothing Then
                Dim s As SheetSection = Nothing
                Dim found As SheetRow = Nothing
                If _sections.TryGetValue(a.Section, s) Then found = s.Rows.FirstOrDefault(Function(r) r.Name = a.RowName)
                If found Is Nothing Then
                    If Not create Then Return Nothing
                    found = RowAt(a.Section, InsertRow(a.Section, -2, a.RowName), False)
                End If
                Return CellOf(a.Section, found, a.Column)
            End If
            Dim byIndex = RowAt(a.Section, a.RowIndex, create)
            Return If(byIndex Is Nothing, Nothing, CellOf(a.Section, byIndex, a.Column))
        End Function

        ''' <summary>The shapes with all their sub-shapes, each after its group.</summary>
        Friend Shared Function WithSubShapes(ByVal shapes As IEnumerable(Of Shape)) As List(Of Shape)
            Dim all As New List(Of Shape)
            For Each s In shapes
                all.Add(s)
                all.AddRange(WithSubShapes(s._subShapes))
            Next
            Return all
        End Function

        Friend Function MiscCells() As IEnumerable(Of Cell)
            Return _misc.Values.SelectMany(Function(r) r.Cells.Values)
        End Function

        ''' <summary>The shape named in a reference such as "Sheet.5" or a shape name, on this page.</summary>
        Friend Function FindSheet(ByVal name As String) As Shape
            Dim all As IEnumerable(Of Shape) = If(_page IsNot Nothing, _page.AllShapes(), If(_ownerMaster IsNot Nothing, _ownerMaster.AllShapes(), Enumerable.Empty(Of Shape)()))
            Return all.FirstOrDefault(Function(s) s.NameID = name OrElse s.Name = name)
        End Function

        ''' <summary>Announces a formula change as Visio does: FormulaChanged and CellChanged.</summary>
        Friend Sub CellChangedByFormula(ByVal cell As Cell)
            If _deleted Then Return
            _app.RunOperation(Sub()
                                  BreakGlueOf(cell)
                                  _app.Fire(VisEventCodes.visEvtMod + VisEventCodes.visEvtFormula, cell, cell, _document)
                                  _app.Fire(VisEventCodes.visEvtMod + VisEventCodes.visEvtCell, cell, cell, _document)
                              End Sub)
        End Sub

        ''' <summary>Copies the sheet, text and sub-shapes of another shape into this one.</summary>
        Friend Sub CopySheetFrom(ByVal other As IVShape)
            _text = other._text
            _oneD = other._oneD
            For Each pair In other._sections
                Dim section As New SheetSection()
                _sections(pair.Key) = section
                For Each r In pair.Value.Rows
                    Dim row As New SheetRow With {.Name = r.Name}
                    section.Rows.Add(row)
                    For Each c In r.Cells
                        Dim cell As New Cell(Self, pair.Key, row, c.Key)
                        cell.CopyFrom(c.Value)
                        row.Cells(c.Key) = cell
                    Next
                Next
            Next
            For Each pair In other._misc
                Dim row As New SheetRow With {.Name = pair.Key}
                _misc(pair.Key) = row
                For Each c In pair.Value.Cells
                    Dim cell As New Cell(Self, c.Value.SectionIndex, row, c.Key)
                    cell.CopyFrom(c.Value)
                    row.Cells(c.Key) = cell
                Next
            Next
        End Sub

#End Region

#Region "Geometry"

        Private Function Num(ByVal name As String) As Double
            Dim c = TryCell(name)
            Return If(c Is Nothing, 0.0, c.ResultIU)
        End Function

        Friend Sub SetNumber(ByVal name As String, ByVal value As Double)
            EnsureCell(name).FormulaU = VisioFormula.FormatNumber(value)
        End Sub

        ''' <summary>A point of the shape's local coordinates on the page.</summary>
        Public Sub XYToPage(ByVal xLocal As Double, ByVal yLocal As Double, ByRef xPage As Double, ByRef yPage As Double)
            Dim a = Num("Angle")
            Dim dx = xLocal - Num("LocPinX")
            Dim dy = yLocal - Num("LocPinY")
            Dim x = Num("PinX") + dx * Math.Cos(a) - dy * Math.Sin(a)
            Dim y = Num("PinY") + dx * Math.Sin(a) + dy * Math.Cos(a)
            If _parentShape IsNot Nothing Then
                _parentShape.XYToPage(x, y, xPage, yPage)
            Else
                xPage = x
                yPage = y
            End If
        End Sub

        ''' <summary>The extents of the shape on the page (visBBoxExtents).</summary>
        Public Sub BoundingBox(ByVal Flags As Short, ByRef lpr8Left As Double, ByRef lpr8Bottom As Double, ByRef lpr8Right As Double, ByRef lpr8Top As Double)
            ' Flags are ignored. The result is always the extents of the corner points (the two
            ' ends for a 1-D shape), with no text, sub-shapes or other box kinds, unlike Visio,
            ' where the flags choose among several kinds of bounding box.
            Dim xs As New List(Of Double), ys As New List(Of Double)
            For Each p In Corners()
                xs.Add(p.Key)
                ys.Add(p.Value)
            Next
            lpr8Left = xs.Min() : lpr8Right = xs.Max()
            lpr8Bottom = ys.Min() : lpr8Top = ys.Max()
        End Sub

        Friend Function Corners() As List(Of KeyValuePair(Of Double, Double))
            Dim list As New List(Of KeyValuePair(Of Double, Double))
            If _oneD Then
                list.Add(New KeyValuePair(Of Double, Double)(Num("BeginX"), Num("BeginY")))
                list.Add(New KeyValuePair(Of Double, Double)(Num("EndX"), Num("EndY")))
                Return list
            End If
            Dim w = Num("Width"), h = Num("Height")
            For Each corner In {New Double() {0, 0}, New Double() {w, 0}, New Double() {0, h}, New Double() {w, h}}
                Dim x, y As Double
                XYToPage(corner(0), corner(1), x, y)
                list.Add(New KeyValuePair(Of Double, Double)(x, y))
            Next
            Return list
        End Function

        ''' <summary>Moves the shape by a distance on the page (its pin, or both ends of a 1-D shape).</summary>
        Friend Sub MoveBy(ByVal dx As Double, ByVal dy As Double)
            If _oneD Then
                For Each n In {"BeginX", "EndX"}
                    SetNumber(n, Num(n) + dx)
                Next
                For Each n In {"BeginY", "EndY"}
                    SetNumber(n, Num(n) + dy)
                Next
            End If
            SetNumber("PinX", Num("PinX") + dx)
            SetNumber("PinY", Num("PinY") + dy)
        End Sub

#End Region

#Region "Glue"

        ''' <summary>
        ''' Glues a connection point (or a 1-D shape's begin or end) of this shape to a connection
        ''' point of another: the glue is listed as a Connect, the shape moves so the points meet,
        ''' and ConnectionsAdded is announced.
        ''' </summary>
        Friend Sub GlueCellTo(ByVal fromCell As Cell, ByVal toCell As Cell)
            Dim target = toCell.Shape
            If toCell.SectionIndex <> VisSectionIndices.visSectionConnectionPts OrElse target Is Me OrElse target._page IsNot _page Then
                Throw New COMException("Inappropriate target object for this action.", &H86DB0898)
            End If
            Dim fromPart As Short
            Dim fromName = fromCell.Name
            If _oneD AndAlso fromName.StartsWith("Begin") Then
                fromPart = 9
            ElseIf _oneD AndAlso fromName.StartsWith("End") Then
                fromPart = 12
            ElseIf fromCell.SectionIndex = VisSectionIndices.visSectionConnectionPts Then
                fromPart = CShort(100 + fromCell.Row)
            Else
                Throw New COMException("Inappropriate source object for this action.", &H86DB0898)
            End If
            _app.RunOperation(Sub() Glue(fromCell, fromPart, target, toCell.Row))
        End Sub

        Private Sub Glue(ByVal fromCell As Cell, ByVal fromPart As Short, ByVal target As Shape, ByVal toRow As Short)
            Unglue(_connects.Where(Function(c) c.FromPart = fromPart).ToList())
            Dim section = CShort(VisSectionIndices.visSectionConnectionPts)
            Dim tx, ty As Double
            target.XYToPage(target.CellsSRC(section, toRow, 0).ResultIU, target.CellsSRC(section, toRow, 1).ResultIU, tx, ty)
            _gluing = True
            Try
                If fromPart = 9 OrElse fromPart = 12 Then
                    Dim prefix = If(fromPart = 9, "Begin", "End")
                    SetNumber(prefix & "X", tx)
                    SetNumber(prefix & "Y", ty)
                    FollowEnds()
                Else
                    Dim fx, fy As Double
                    XYToPage(CellsSRC(section, fromCell.Row, 0).ResultIU, CellsSRC(section, fromCell.Row, 1).ResultIU, fx, fy)
                    MoveBy(tx - fx, ty - fy)
                End If
            Finally
                _gluing = False
            End Try

            Dim fromX = If(fromPart = 9 OrElse fromPart = 12, EnsureCell(If(fromPart = 9, "BeginX", "EndX")), CellsSRC(section, fromCell.Row, 0))
            Dim connect As New Connect(Self, fromX, fromPart, target, target.CellsSRC(section, toRow, 0), CShort(100 + toRow))
            _connects.Add(connect)
            _app.Undo_Record(Sub() _connects.Remove(connect), Sub() _connects.Add(connect))
            _app.Fire(VisEventCodes.visEvtAdd + VisEventCodes.visEvtConnect, _document, New Connects(New List(Of Connect) From {connect}, Self), _document)
        End Sub

        ''' <summary>A 1-D shape's pin, width and angle follow its ends, as Visio's 1-D formulas make them.</summary>
        Private Sub FollowEnds()
            Dim bx = Num("BeginX"), by = Num("BeginY"), ex = Num("EndX"), ey = Num("EndY")
            SetNumber("Width", Math.Sqrt((ex - bx) ^ 2 + (ey - by) ^ 2))
            SetNumber("Angle", Math.Atan2(ey - by, ex - bx))
            SetNumber("PinX", (bx + ex) / 2)
            SetNumber("PinY", (by + ey) / 2)
        End Sub

        ''' <summary>
        ''' A new formula in a cell that holds glue breaks it, as moving a glued shape does in Visio:
        ''' BeginX/BeginY or EndX/EndY of a 1-D shape, PinX/PinY of a 2-D shape glued by its points.
        ''' </summary>
        Private Sub BreakGlueOf(ByVal cell As Cell)
            If _gluing OrElse _connects.Count = 0 OrElse cell.SectionIndex <> VisSectionIndices.visSectionObject Then Return
            Dim name = cell.Name
            Dim part As Func(Of Connect, Boolean)
            If _oneD AndAlso (name = "BeginX" OrElse name = "BeginY") Then
                part = Function(c) c.FromPart = 9
            ElseIf _oneD AndAlso (name = "EndX" OrElse name = "EndY") Then
                part = Function(c) c.FromPart = 12
            ElseIf Not _oneD AndAlso (name = "PinX" OrElse name = "PinY") Then
                part = Function(c) c.FromPart >= 100
            Else
                Return
            End If
            Unglue(_connects.Where(part).ToList())
        End Sub

        ''' <summary>Removes glue and announces ConnectionsDeleted, once for each shape the glue was from.</summary>
        Friend Sub Unglue(ByVal connects As List(Of Connect))
            If connects.Count = 0 Then Return
            For Each c In connects
                Dim removed = c
                Dim owner = c.FromSheet
                owner._connects.Remove(c)
                _app.Undo_Record(Sub() owner._connects.Add(removed), Sub() owner._connects.Remove(removed))
            Next
            For Each group In connects.GroupBy(Function(c) c.FromSheet)
                _app.Fire(VisEventCodes.visEvtDel + VisEventCodes.visEvtConnect, _document, New Connects(group.ToList(), group.Key), _document)
            Next
        End Sub

#End Region

        ''' <summary>Deletes the shape: BeforeSelectionDelete first, then its glue and the shape.</summary>
        Public Sub Delete()
            If _page Is Nothing OrElse _deleted Then Return
            _app.RunOperation(Sub() _page.DeleteShapes(New List(Of Shape) From {Self}))
        End Sub

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

    ''' <summary>A shape (the coclass of IVShape).</summary>
    Public Class Shape
        Inherits IVShape
    End Class

    ''' <summary>The text of a shape.</summary>
    Public Class Characters
        Private ReadOnly _shape As Shape

        ''' <summary>
        ''' Only the whole-shape Text is carried. Visio's Characters object also has Begin and End
        ''' ranges and character, paragraph and field formatting, none of which exists in this stub.
        ''' </summary>
        Friend Sub New(ByVal shape As Shape)
            _shape = shape
        End Sub

        Public Property Text() As String
            Get
                Return _shape.Text
            End Get
            Set(ByVal value As String)
                _shape.Text = value
            End Set
        End Property
    End Class

    ''' <summary>One glue: a cell of FromSheet glued to a connection point of ToSheet.</summary>
    Public Class Connect
        Private ReadOnly _from As Shape, _to As Shape
        Private ReadOnly _fromCell As Cell, _toCell As Cell
        Private ReadOnly _fromPart As Short, _toPart As Short

        Friend Sub New(ByVal fromSheet As Shape, ByVal fromCell As Cell, ByVal fromPart As Short, ByVal toSheet As Shape, ByVal toCell As Cell, ByVal toPart As Short)
            _from = fromSheet : _fromCell = fromCell : _fromPart = fromPart
            _to = toSheet : _toCell = toCell : _toPart = toPart
        End Sub

        Public ReadOnly Property FromSheet() As Shape
            Get
                Return _from
            End Get
        End Property

        Public ReadOnly Property ToSheet() As Shape
            Get
                Return _to
            End Get
        End Property

        Public ReadOnly Property FromCell() As Cell
            Get
                Return _fromCell
            End Get
        End Property

        Public ReadOnly Property ToCell() As Cell
            Get
                Return _toCell
            End Get
        End Property

        Public ReadOnly Property FromPart() As Short
            Get
                Return _fromPart
            End Get
        End Property

        Public ReadOnly Property ToPart() As Short
            Get
                Return _toPart
            End Get
        End Property

    End Class

    ''' <summary>A list of glue (1-based), as Shape.Connects and the connection events give it.</summary>
    Public Class Connects
        Implements IEnumerable

        Private ReadOnly _list As List(Of Connect)
        Private ReadOnly _owner As Shape

        Friend Sub New(ByVal list As List(Of Connect), ByVal owner As Shape)
            _list = New List(Of Connect)(list)
            _owner = owner
        End Sub

        Public ReadOnly Property Count() As Short
            Get
                Return CShort(_list.Count)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal lIndex As Short) As Connect
            Get
                Return _list(lIndex - 1)
            End Get
        End Property

        ''' <summary>The shape the glue is from (the first connect's, else the owner).</summary>
        Public ReadOnly Property FromSheet() As Shape
            Get
                Return If(_list.Count > 0, _list(0).FromSheet, _owner)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    ''' <summary>The Hyperlink rows of a shape.</summary>
    Public Class Hyperlinks
        Implements IEnumerable

        Private ReadOnly _shape As Shape

        Friend Sub New(ByVal shape As Shape)
            _shape = shape
        End Sub

        Public ReadOnly Property Count() As Short
            Get
                Return _shape.RowCount(CShort(VisSectionIndices.visSectionHyperlink))
            End Get
        End Property

        ''' <summary>The hyperlink of that 0-based row.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Hyperlink
            Get
                If TypeOf Index Is String Then
                    For i = 0 To Count - 1
                        If _shape.CellsSRC(CShort(VisSectionIndices.visSectionHyperlink), CShort(i), 0).RowNameU = CStr(Index) Then Return New Hyperlink(_shape, CShort(i))
                    Next
                    Throw New COMException("No hyperlink of that name.", &H86DB089A)
                End If
                Return New Hyperlink(_shape, CShort(Index))
            End Get
        End Property

        Public Function Add() As Hyperlink
            Dim n = 1
            While _shape.CellExistsU("Hyperlink.Row_" & n, 0) <> 0
                n += 1
            End While
            Return New Hyperlink(_shape, _shape.AddNamedRow(CShort(VisSectionIndices.visSectionHyperlink), "Row_" & n, 0))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Hyperlink)
            For i = 0 To Count - 1
                list.Add(New Hyperlink(_shape, CShort(i)))
            Next
            Return list.GetEnumerator()
        End Function
    End Class

    ''' <summary>A hyperlink: a row of the Hyperlink section.</summary>
    Public Class Hyperlink
        Private ReadOnly _shape As Shape
        Private ReadOnly _row As Short

        Friend Sub New(ByVal shape As Shape, ByVal row As Short)
            _shape = shape
            _row = row
        End Sub

        Private Function Field(ByVal column As Short) As Cell
            Return _shape.CellsSRC(CShort(VisSectionIndices.visSectionHyperlink), _row, column)
        End Function

        Private Function Quote(ByVal s As String) As String
            Return """" & s.Replace("""", """""") & """"
        End Function

        Public Property Name() As String
            Get
                Return Field(0).RowNameU
            End Get
            Set(ByVal value As String)
                Field(0).RowNameU = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return Field(0).ResultStr("")
            End Get
            Set(ByVal value As String)
                Field(0).FormulaU = Quote(value)
            End Set
        End Property

        Public Property Address() As String
            Get
                Return Field(1).ResultStr("")
            End Get
            Set(ByVal value As String)
                Field(1).FormulaU = Quote(value)
            End Set
        End Property

        Public Property SubAddress() As String
            Get
                Return Field(2).ResultStr("")
            End Get
            Set(ByVal value As String)
                Field(2).FormulaU = Quote(value)
            End Set
        End Property

        Public Property NewWindow() As Short
            Get
                Return CShort(If(Field(5).ResultIU <> 0, -1, 0))
            End Get
            Set(ByVal value As Short)
                Field(5).FormulaU = If(value <> 0, "TRUE", "FALSE")
            End Set
        End Property

        Public Sub Delete()
            _shape.DeleteRow(CShort(VisSectionIndices.visSectionHyperlink), _row)
        End Sub
    End Class

    ''' <summary>The layers of a page.</summary>
    Public Class Layers
        Implements IEnumerable

        Private ReadOnly _page As Page

        Friend Sub New(ByVal page As Page)
            _page = page
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Layer
            Get
                ' A name that no layer has makes First throw InvalidOperationException in this
                ' stub, unlike Visio, which raises a COMException for an unknown item name.
                If TypeOf Index Is String Then Return _page._layers.First(Function(l) l.Name = CStr(Index))
                Return _page._layers(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(ByVal LayerName As String) As Layer
            Dim layer As New Layer(_page, LayerName)
            _page._layers.Add(layer)
            Return layer
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _page._layers.GetEnumerator()
        End Function
    End Class

    ''' <summary>A layer: its name, its cells (a row of the page's layer section) and its shapes.</summary>
    Public Class Layer
        Private ReadOnly _page As Page
        Private _name As String
        ''' <summary>
        ''' The layer's cells live in a row of their own that the page sheet never lists. Row counts
        ''' and SRC lookups of the page sheet's layer section therefore do not see them, unlike
        ''' Visio, where each layer is a row of the page's Layers section.
        ''' </summary>
        Private ReadOnly _cells As New SheetRow()

        Friend Sub New(ByVal page As Page, ByVal name As String)
            _page = page
            _name = name
        End Sub

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public ReadOnly Property CellsC(ByVal Column As Short) As Cell
            Get
                Dim c As Cell = Nothing
                If Not _cells.Cells.TryGetValue(Column, c) Then
                    c = New Cell(_page.PageSheet, CShort(VisSectionIndices.visSectionObject), _cells, Column)
                    _cells.Cells(Column) = c
                End If
                Return c
            End Get
        End Property

        Public Sub Add(ByVal SheetObject As Shape, ByVal fPresMems As Short)
            ' Only the shape itself joins the layer and fPresMems is ignored, so a group's
            ' sub-shapes are left alone. In Visio, that argument decides whether members keep
            ' their earlier layer assignments.
            If Not SheetObject._layers.Contains(Me) Then SheetObject._layers.Add(Me)
        End Sub

        Public Sub Remove(ByVal SheetObject As Shape, ByVal fPresMems As Short)
            SheetObject._layers.Remove(Me)
        End Sub
    End Class

End Namespace
