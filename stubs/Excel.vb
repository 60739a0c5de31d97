' Stand-in for Microsoft Excel's automation object (Microsoft.Office.Interop.Excel), as a program
' reaches it late-bound through CreateObject("Excel.Application"): workbooks of one sheet, a paste of
' the clipboard's tab-separated text into the sheet's cells, the current region, and tables (list
' objects) with a header row. It writes what it receives to standard output, so a run shows it.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Excel's application object, found by its ProgId as CreateObject finds a COM class.</summary>
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly _workbooks As Workbooks
        Private _visible As Boolean
        Friend ActiveBook As Workbook

        Public Sub New()
            _workbooks = New Workbooks(Me)
        End Sub

        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
            End Set
        End Property

        Public ReadOnly Property Workbooks() As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        ''' <summary>The active workbook's window; Nothing while no workbook is open.</summary>
        Public ReadOnly Property ActiveWindow() As Window
            Get
                Return If(ActiveBook Is Nothing, Nothing, ActiveBook.Window)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet() As Worksheet
            Get
                Return If(ActiveBook Is Nothing, Nothing, ActiveBook.Sheet)
            End Get
        End Property

        ''' <summary>The selected range of the active sheet.</summary>
        Public ReadOnly Property Selection() As Object
            Get
                Return If(ActiveBook Is Nothing, Nothing, ActiveBook.Sheet.Selected)
            End Get
        End Property

        ''' <summary>A range of the active sheet by a table's reference: "Table1[#All]" is the whole table.</summary>
        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Dim reference = CStr(Cell1)
            Dim table = If(ActiveSheet Is Nothing OrElse Not reference.EndsWith("[#All]", StringComparison.OrdinalIgnoreCase), Nothing,
                           ActiveSheet.ListObjects.Find(reference.Substring(0, reference.Length - 6)))
            If table Is Nothing Then Throw New COMException("Exception from HRESULT: 0x800A03EC", &H800A03EC)
            Return table.Whole
        End Function
    End Class

    Public Class Workbooks
        Private ReadOnly _app As Application
        Private ReadOnly _list As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            _app = app
        End Sub

        ''' <summary>A new workbook of one empty sheet, made the active one.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Dim book As New Workbook(_app)
            _list.Add(book)
            _app.ActiveBook = book
            Return book
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Window As Window

        Friend Sub New(ByVal app As Application)
            Sheet = New Worksheet("Sheet1")
            Window = New Window(app, Me)
        End Sub
    End Class

    Public Class Window
        Private ReadOnly _app As Application
        Private ReadOnly _book As Workbook

        Friend Sub New(ByVal app As Application, ByVal book As Workbook)
            _app = app
            _book = book
        End Sub

        ''' <summary>Makes the window's workbook the active one.</summary>
        Public Sub Activate()
            _app.ActiveBook = _book
        End Sub
    End Class

    ''' <summary>A sheet: its cells by row and column (1-based), the selection and its tables.</summary>
    Public Class Worksheet
        Friend ReadOnly Name As String
        Friend ReadOnly Cells As New Dictionary(Of Long, String)
        Friend Selected As Range
        Private ReadOnly _listObjects As ListObjects

        Friend Sub New(ByVal name As String)
            Me.Name = name
            Selected = New Range(Me, 1, 1, 1, 1)
            _listObjects = New ListObjects(Me)
        End Sub

        Friend Function Value(ByVal row As Integer, ByVal column As Integer) As String
            Dim text As String = Nothing
            Return If(Cells.TryGetValue(CLng(row) << 16 Or column, text), text, "")
        End Function

        Public ReadOnly Property ListObjects() As ListObjects
            Get
                Return _listObjects
            End Get
        End Property

        ''' <summary>
        ''' Pastes the clipboard's text at the selection's top-left cell: one row a line, one cell a
        ''' tab-separated field. The pasted block becomes the selection.
        ''' </summary>
        Public Sub Paste(Optional ByVal Destination As Object = Nothing, Optional ByVal Link As Object = Nothing)
            If Not Clipboard.ContainsText() Then Throw New COMException("Paste method of Worksheet class failed", &H800A03EC)
            Dim lines = Clipboard.GetText().Replace(vbCrLf, vbLf).TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)
            Dim top = Selected.Top, left = Selected.Left, width = 1
            For r = 0 To lines.Length - 1
                Dim fields = lines(r).Split(ControlChars.Tab)
                width = Math.Max(width, fields.Length)
                For c = 0 To fields.Length - 1
                    If fields(c).Length > 0 Then Cells(CLng(top + r) << 16 Or (left + c)) = fields(c)
                Next
            Next
            Selected = New Range(Me, top, left, top + lines.Length - 1, left + width - 1)
            Console.WriteLine("Excel: pasted into " & Selected.Address & ":")
            Selected.Write()
        End Sub
    End Class

    ''' <summary>A block of cells of a sheet, from Top/Left to Bottom/Right (1-based).</summary>
    Public Class Range
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Top As Integer, Left As Integer, Bottom As Integer, Right As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer)
            Me.Sheet = sheet
            Me.Top = top : Me.Left = left : Me.Bottom = bottom : Me.Right = right
        End Sub

        Friend ReadOnly Property Address() As String
            Get
                Return Sheet.Name & "!" & CellName(Top, Left) & ":" & CellName(Bottom, Right)
            End Get
        End Property

        Private Shared Function CellName(ByVal row As Integer, ByVal column As Integer) As String
            Dim letters = ""
            Do
                column -= 1
                letters = ChrW(AscW("A"c) + column Mod 26) & letters
                column \= 26
            Loop While column > 0
            Return "$" & letters & "$" & row.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The range grown until it is bounded by empty rows and columns (or the sheet's edge).</summary>
        Public ReadOnly Property CurrentRegion() As Range
            Get
                Dim t = Top, l = Left, b = Bottom, r = Right
                Dim grown As Boolean
                Do
                    grown = False
                    If t > 1 AndAlso AnyFilled(t - 1, Math.Max(1, l - 1), t - 1, r + 1) Then t -= 1 : grown = True
                    If AnyFilled(b + 1, Math.Max(1, l - 1), b + 1, r + 1) Then b += 1 : grown = True
                    If l > 1 AndAlso AnyFilled(Math.Max(1, t - 1), l - 1, b + 1, l - 1) Then l -= 1 : grown = True
                    If AnyFilled(Math.Max(1, t - 1), r + 1, b + 1, r + 1) Then r += 1 : grown = True
                Loop While grown
                Return New Range(Sheet, t, l, b, r)
            End Get
        End Property

        Private Function AnyFilled(ByVal t As Integer, ByVal l As Integer, ByVal b As Integer, ByVal r As Integer) As Boolean
            For row = t To b
                For column = l To r
                    If Sheet.Value(row, column).Length > 0 Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>Makes this range the sheet's selection.</summary>
        Public Function [Select]() As Object
            Sheet.Selected = Me
            Return True
        End Function

        ''' <summary>Writes the range's rows to standard output, cells separated by " | ".</summary>
        Friend Sub Write()
            For row = Top To Bottom
                Dim cells As New List(Of String)
                For column = Left To Right
                    cells.Add(Sheet.Value(row, column))
                Next
                Console.WriteLine("  " & String.Join(" | ", cells))
            Next
        End Sub
    End Class

    ''' <summary>The tables of a sheet, by name.</summary>
    Public Class ListObjects
        Private ReadOnly _sheet As Worksheet
        Private ReadOnly _list As New List(Of ListObject)

        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub

        Friend Function Find(ByVal name As String) As ListObject
            Return _list.FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As ListObject
            Get
                Dim table = Find(CStr(Index))
                If table Is Nothing Then Throw New COMException("Subscript out of range", &H8002000B)
                Return table
            End Get
        End Property

        ''' <summary>
        ''' Makes a table over a range (SourceType 1, xlSrcRange) whose first row is its header row
        ''' (XlListObjectHasHeaders 1, xlYes), named TableN, N one more than the tables made.
        ''' </summary>
        Public Function Add(Optional ByVal SourceType As Object = Nothing, Optional ByVal Source As Object = Nothing, Optional ByVal LinkSource As Object = Nothing,
                            Optional ByVal XlListObjectHasHeaders As Object = Nothing, Optional ByVal Destination As Object = Nothing) As ListObject
            Dim area = TryCast(Source, Range)
            If CInt(If(SourceType, 1)) <> 1 OrElse CInt(If(XlListObjectHasHeaders, 1)) <> 1 OrElse area Is Nothing OrElse area.Sheet IsNot _sheet Then
                Throw New COMException("Exception from HRESULT: 0x800A03EC", &H800A03EC)
            End If
            Dim table As New ListObject("Table" & (_list.Count + 1).ToString(CultureInfo.InvariantCulture), area)
            _list.Add(table)
            Console.WriteLine("Excel: " & table.Name & " made over " & area.Address & " with its header row")
            Return table
        End Function
    End Class

    Public Class ListObject
        Private _name As String
        Private _style As Object = ""
        Friend ReadOnly Whole As Range

        Friend Sub New(ByVal name As String, ByVal whole As Range)
            _name = name
            Me.Whole = whole
        End Sub

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                Console.WriteLine("Excel: " & _name & " renamed " & value)
                _name = value
            End Set
        End Property

        Public Property TableStyle() As Object
            Get
                Return _style
            End Get
            Set(ByVal value As Object)
                _style = value
                Console.WriteLine("Excel: " & _name & " styled " & CStr(value))
            End Set
        End Property
    End Class

End Namespace
