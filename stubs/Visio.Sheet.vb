' Stand-in for Visio's ShapeSheet (Microsoft.Office.Interop.Visio): sections, rows and cells of a
' shape, page, master or document sheet, addressed by Visio's own section/row/cell numbers or by
' universal cell names, with formulas evaluated by VisioFormula.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Visio

    ''' <summary>A row of a ShapeSheet section: its name (named rows) and its cells by column.</summary>
    Friend Class SheetRow
        Public Name As String = ""
        Public ReadOnly Cells As New Dictionary(Of Short, Cell)
    End Class

    ''' <summary>A ShapeSheet section: its rows in order.</summary>
    Friend Class SheetSection
        Public ReadOnly Rows As New List(Of SheetRow)
    End Class

    ''' <summary>A ShapeSheet cell: its formula, and the result the formula gives.</summary>
    Public Class Cell
        Private ReadOnly _shape As Shape
        Friend ReadOnly SectionIndex As Short
        Friend ReadOnly ColumnIndex As Short
        Friend ReadOnly SheetRow As SheetRow
        Private _formula As String = ""

        Friend Sub New(ByVal shape As Shape, ByVal section As Short, ByVal row As SheetRow, ByVal column As Short)
            _shape = shape
            SectionIndex = section
            SheetRow = row
            ColumnIndex = column
        End Sub

        Public ReadOnly Property Shape() As Shape
            Get
                Return _shape
            End Get
        End Property

        Public ReadOnly Property Application() As Application
            Get
                Return _shape.Application
            End Get
        End Property

        Public ReadOnly Property Section() As Short
            Get
                Return SectionIndex
            End Get
        End Property

        ''' <summary>The row's index within its section.</summary>
        Public ReadOnly Property Row() As Short
            Get
                Return CShort(_shape.RowIndexOf(SectionIndex, SheetRow))
            End Get
        End Property

        Public Property RowName() As String
            Get
                Return SheetRow.Name
            End Get
            Set(ByVal value As String)
                SheetRow.Name = value
            End Set
        End Property

        ''' <summary>
        ''' Visio keeps a local RowName and a universal RowNameU that can differ. In this stub both
        ''' read and write the same single SheetRow.Name, so setting one also changes the other.
        ''' </summary>
        Public Property RowNameU() As String
            Get
                Return SheetRow.Name
            End Get
            Set(ByVal value As String)
                SheetRow.Name = value
            End Set
        End Property

        ''' <summary>The cell's universal name, such as "Prop.PartNumber", "User.Country.Prompt" or "Connections.X2".</summary>
        Public ReadOnly Property Name() As String
            Get
                ' Gives the universal name. In Visio, Cell.Name gives the local name and NameU the
                ' universal one.
                Return CellNames.CellName(Me)
            End Get
        End Property

        ''' <summary>The formula as written, with its leading "=" when it was given one.</summary>
        Public Property FormulaU() As String
            Get
                Return _formula
            End Get
            Set(ByVal value As String)
                SetFormula(value, True)
            End Set
        End Property

        ''' <summary>
        ''' In Visio, Formula uses local syntax and FormulaU universal syntax. This stub makes no
        ''' such distinction: both read and write the same stored text unchanged.
        ''' </summary>
        Public Property Formula() As String
            Get
                Return FormulaU
            End Get
            Set(ByVal value As String)
                FormulaU = value
            End Set
        End Property

        ''' <summary>
        ''' In Visio, FormulaForceU writes even into a formula protected by GUARD. This stub has no
        ''' guarding, so it behaves exactly like setting FormulaU.
        ''' </summary>
        Public Property FormulaForceU() As String
            Get
                Return FormulaU
            End Get
            Set(ByVal value As String)
                FormulaU = value
            End Set
        End Property

        ''' <summary>Sets the formula; a formula that doesn't parse is refused as Visio refuses it.</summary>
        Friend Sub SetFormula(ByVal value As String, ByVal announce As Boolean)
            If value Is Nothing Then value = ""
            VisioFormula.Check(value)
            Dim old = _formula
            _formula = value
            If announce AndAlso old <> value Then
                _shape.Application.Undo_Record(Sub() _formula = old, Sub() _formula = value)
                _shape.CellChangedByFormula(Me)
            End If
        End Sub

        ''' <summary>A formula as a file holds it, unchecked (report definitions hold plain XML).</summary>
        Friend Sub LoadFormula(ByVal value As String)
            _formula = If(value, "")
        End Sub

        Friend Sub CopyFrom(ByVal other As Cell)
            _formula = other._formula
        End Sub

        ''' <summary>The value of the formula: a String, Double or Boolean.</summary>
        Friend Function Value() As Object
            Return VisioFormula.Evaluate(_formula, Me)
        End Function

        ''' <summary>The result in internal units (inches, radians).</summary>
        Public Property ResultIU() As Double
            Get
                Return VisioFormula.ToNumber(Value())
            End Get
            Set(ByVal value As Double)
                FormulaU = VisioFormula.FormatNumber(value)
            End Set
        End Property

        ''' <summary>The result as text: a string as it is, a number in the given units.</summary>
        Public ReadOnly Property ResultStr(ByVal UnitsNameOrCode As Object) As String
            Get
                Dim v = Value()
                If TypeOf v Is Double Then Return VisioFormula.FormatNumber(VisioFormula.FromInternal(CDbl(v), UnitsNameOrCode))
                If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
                Return CStr(v)
            End Get
        End Property

        ''' <summary>Evaluates the cell again and announces it, as Visio does for a TRIGGER.</summary>
        Public Sub Trigger()
            _shape.CellChangedByFormula(Me)
        End Sub

        ''' <summary>Glues this cell's point of its shape to a connection point of another shape.</summary>
        Public Sub GlueTo(ByVal CellObject As Cell)
            _shape.Application.RunOperation(Sub() _shape.GlueCellTo(Me, CellObject))
        End Sub

    End Class

    ''' <summary>Maps universal cell names to sections, rows and columns, and back.</summary>
    Friend NotInheritable Class CellNames
        Private Sub New()
        End Sub

        Private Shared ReadOnly XForm As String() = {"PinX", "PinY", "Width", "Height", "LocPinX", "LocPinY", "Angle", "FlipX", "FlipY", "ResizeMode"}
        Private Shared ReadOnly XForm1D As String() = {"BeginX", "BeginY", "EndX", "EndY"}
        ' Each section's cell names with Visio's column numbers (VisCellIndices).
        Private Shared ReadOnly PropCells As String() = Columns("Value", 0, "Prompt", 1, "Label", 2, "Format", 3, "SortKey", 4, "Type", 5, "Invisible", 6, "Verify", 7, "LangID", 14, "Calendar", 15)
        Private Shared ReadOnly UserCells As String() = Columns("Value", 0, "Prompt", 1)
        Private Shared ReadOnly ConnectionCells As String() = Columns("X", 0, "Y", 1, "DirX", 2, "DirY", 3, "Type", 4, "D", 5)
        Private Shared ReadOnly ConnectionOldCells As String() = Columns("X", 0, "Y", 1, "A", 2, "B", 3, "C", 4, "D", 5)
        Private Shared ReadOnly ActionCells As String() = Columns("Menu", 0, "Prompt", 1, "Help", 2, "Action", 3, "Checked", 4, "Disabled", 5, "ReadOnly", 6, "Invisible", 7, "BeginGroup", 8, "TagName", 14, "ButtonFace", 15, "SortKey", 16)
        Private Shared ReadOnly SmartTagCells As String() = Columns("X", 0, "Y", 1, "TagName", 2, "XJustify", 3, "YJustify", 4, "DisplayMode", 5, "ButtonFace", 6, "Disabled", 7, "Description", 15)
        Private Shared ReadOnly ControlCells As String() = Columns("X", 0, "Y", 1, "XDyn", 2, "YDyn", 3, "XCon", 4, "YCon", 5, "CanGlue", 6, "Prompt", 8)
        Private Shared ReadOnly HyperlinkCells As String() = Columns("Description", 0, "Address", 1, "SubAddress", 2, "ExtraInfo", 3, "Frame", 4, "NewWindow", 5, "Default", 6, "Invisible", 7, "SortKey", 8)

        ' A table of cell names by column number, from name/number pairs.
        Private Shared Function Columns(ParamArray pairs As Object()) As String()
            Dim table(CInt(pairs(pairs.Length - 1))) As String
            For i = 0 To pairs.Length - 1 Step 2
                table(CInt(pairs(i + 1))) = CStr(pairs(i))
            Next
            Return table
        End Function

        ''' <summary>Object-section row of the other single cells, kept by name.</summary>
        Friend Const MiscRow As Short = 200
        ''' <summary>The Events section's cells, which every shape has.</summary>
        Friend Shared ReadOnly EventCells As String() = {"TheData", "TheText", "EventDblClick", "EventXFMod", "EventDrop"}

        Friend Shared Function SectionOf(ByVal prefix As String) As Short
            Select Case prefix
                Case "Prop" : Return CShort(VisSectionIndices.visSectionProp)
                Case "User" : Return CShort(VisSectionIndices.visSectionUser)
                Case "Connections" : Return CShort(VisSectionIndices.visSectionConnectionPts)
                Case "Actions" : Return CShort(VisSectionIndices.visSectionAction)
                Case "SmartTags" : Return CShort(VisSectionIndices.visSectionSmartTag)
                Case "Controls" : Return CShort(VisSectionIndices.visSectionControls)
                Case "Hyperlink", "Hyperlinks" : Return CShort(VisSectionIndices.visSectionHyperlink)
            End Select
            Return -1
        End Function

        Private Shared Function ColumnsOf(ByVal section As Short) As String()
            Select Case section
                Case VisSectionIndices.visSectionProp : Return PropCells
                Case VisSectionIndices.visSectionUser : Return UserCells
                Case VisSectionIndices.visSectionConnectionPts : Return ConnectionCells
                Case VisSectionIndices.visSectionAction : Return ActionCells
                Case VisSectionIndices.visSectionSmartTag : Return SmartTagCells
                Case VisSectionIndices.visSectionControls : Return ControlCells
                Case VisSectionIndices.visSectionHyperlink : Return HyperlinkCells
            End Select
            Return Nothing
        End Function

        Private Shared Function PrefixOf(ByVal section As Short) As String
            Select Case section
                Case VisSectionIndices.visSectionProp : Return "Prop"
                Case VisSectionIndices.visSectionUser : Return "User"
                Case VisSectionIndices.visSectionConnectionPts : Return "Connections"
                Case VisSectionIndices.visSectionAction : Return "Actions"
                Case VisSectionIndices.visSectionSmartTag : Return "SmartTags"
                Case VisSectionIndices.visSectionControls : Return "Controls"
                Case VisSectionIndices.visSectionHyperlink : Return "Hyperlink"
            End Select
            Return Nothing
        End Function

        ''' <summary>A cell address: the section, the row (by index or by name) and the column.</summary>
        Friend Structure Address
            Public Section As Short
            Public RowIndex As Integer
            Public RowName As String
            Public Column As Short
            Public MiscName As String
        End Structure

        ''' <summary>Parses a universal cell name; False when it names no cell Visio knows.</summary>
        Friend Shared Function TryParse(ByVal name As String, ByRef address As Address) As Boolean
            address = New Address With {.RowIndex = -1}
            If String.IsNullOrEmpty(name) Then Return False
            Dim i = Array.IndexOf(XForm, name)
            If i >= 0 Then
                address.Section = CShort(VisSectionIndices.visSectionObject)
                address.RowIndex = VisRowIndices.visRowXFormOut
                address.Column = CShort(i)
                Return True
            End If
            i = Array.IndexOf(XForm1D, name)
            If i >= 0 Then
                address.Section = CShort(VisSectionIndices.visSectionObject)
                address.RowIndex = VisRowIndices.visRowXForm1D
                address.Column = CShort(i)
                Return True
            End If
            Dim dot = name.IndexOf("."c)
            If dot < 0 Then
                If Not System.Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z][A-Za-z0-9]*$") Then Return False
                address.Section = CShort(VisSectionIndices.visSectionObject)
                address.RowIndex = MiscRow
                address.MiscName = name
                Return True
            End If
            address.Section = SectionOf(name.Substring(0, dot))
            If address.Section < 0 Then Return False
            Dim columns = ColumnsOf(address.Section)
            Dim rest = name.Substring(dot + 1)
            ' Unnamed rows: "Connections.X2", "Connections.Type[3]", "Controls.X1" (1-based).
            Dim m = System.Text.RegularExpressions.Regex.Match(rest, "^([A-Za-z]+)(?:(\d+)|\[(\d+)\])$")
            If m.Success AndAlso (address.Section = VisSectionIndices.visSectionConnectionPts OrElse address.Section = VisSectionIndices.visSectionControls) Then
                Dim col = Array.IndexOf(columns, m.Groups(1).Value)
                If col < 0 AndAlso address.Section = VisSectionIndices.visSectionConnectionPts Then col = Array.IndexOf(ConnectionOldCells, m.Groups(1).Value)
                If col >= 0 Then
                    address.RowIndex = CInt(If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)) - 1
                    address.Column = CShort(col)
                    Return address.RowIndex >= 0
                End If
            End If
            ' Named rows: "Prop.PartNumber", "Prop.PartNumber.Format", "Connections.SlotLeft.X".
            Dim parts = rest.Split("."c)
            If parts.Length > 2 OrElse parts(0).Length = 0 Then Return False
            address.RowName = parts(0)
            If parts.Length = 1 Then
                address.Column = 0
            Else
                Dim col = Array.IndexOf(columns, parts(1))
                If col < 0 AndAlso address.Section = VisSectionIndices.visSectionConnectionPts Then col = Array.IndexOf(ConnectionOldCells, parts(1))
                If col < 0 Then Return False
                address.Column = CShort(col)
            End If
            If address.Section = VisSectionIndices.visSectionHyperlink AndAlso parts.Length = 1 Then address.Column = 1
            Return True
        End Function

        Friend Shared Function CellName(ByVal cell As Cell) As String
            If cell.SectionIndex = VisSectionIndices.visSectionObject Then
                Dim rowIndex = cell.Row
                If rowIndex = VisRowIndices.visRowXFormOut AndAlso cell.ColumnIndex < XForm.Length Then Return XForm(cell.ColumnIndex)
                If rowIndex = VisRowIndices.visRowXForm1D AndAlso cell.ColumnIndex < XForm1D.Length Then Return XForm1D(cell.ColumnIndex)
                Return cell.SheetRow.Name
            End If
            Dim prefix = PrefixOf(cell.SectionIndex)
            Dim columns = ColumnsOf(cell.SectionIndex)
            If prefix Is Nothing Then Return ""
            Dim col = If(cell.ColumnIndex < columns.Length AndAlso columns(cell.ColumnIndex) IsNot Nothing, columns(cell.ColumnIndex), CStr(cell.ColumnIndex))
            If cell.SheetRow.Name = "" Then Return prefix & "." & col & (cell.Row + 1).ToString(CultureInfo.InvariantCulture)
            If cell.ColumnIndex = 0 AndAlso cell.SectionIndex <> VisSectionIndices.visSectionConnectionPts Then Return prefix & "." & cell.SheetRow.Name
            Return prefix & "." & cell.SheetRow.Name & "." & col
        End Function
    End Class

End Namespace
