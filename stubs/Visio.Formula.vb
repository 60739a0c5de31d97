' Stand-in for Visio's formula engine (Microsoft.Office.Interop.Visio): a small evaluator for the
' formulas the add-in writes and reads: strings, numbers with units, booleans, cell references
' (local and Sheet.n!Cell), arithmetic, "&", comparisons and a few functions (INDEX, LOOKUP,
' SHAPETEXT, IF, STRSAME, NOT).
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Visio

    Friend NotInheritable Class VisioFormula
        Private Sub New()
        End Sub

        Private ReadOnly _text As String
        Private _pos As Integer
        Private ReadOnly _cell As Cell
        Private ReadOnly _evaluate As Boolean
        <ThreadStatic> Private Shared _depth As Integer

        Private Sub New(ByVal text As String, ByVal cell As Cell, ByVal evaluate As Boolean)
            _text = text
            _cell = cell
            _evaluate = evaluate
        End Sub

        ''' <summary>Refuses a formula that doesn't parse, with Visio's #NAME? error.</summary>
        Friend Shared Sub Check(ByVal formula As String)
            Dim p As New VisioFormula(Body(formula), Nothing, False)
            p.Run()
        End Sub

        Friend Shared Function Evaluate(ByVal formula As String, ByVal cell As Cell) As Object
            If _depth > 50 Then Throw New COMException("#REF! circular reference", &H86DB0000)
            _depth += 1
            Try
                Return New VisioFormula(Body(formula), cell, True).Run()
            Finally
                _depth -= 1
            End Try
        End Function

        Private Shared Function Body(ByVal formula As String) As String
            Dim f = If(formula, "").Trim()
            If f.StartsWith("=") Then f = f.Substring(1)
            Return f
        End Function

        Private Function Run() As Object
            SkipSpace()
            If _pos >= _text.Length Then Return ""
            Dim v = Comparison()
            SkipSpace()
            If _pos < _text.Length Then Fail()
            Return v
        End Function

        Private Sub Fail()
            Throw New COMException("#NAME? in formula '" & _text & "'", &H86DB0899)
        End Sub

        Private Sub SkipSpace()
            While _pos < _text.Length AndAlso Char.IsWhiteSpace(_text(_pos))
                _pos += 1
            End While
        End Sub

        Private Function Peek(ByVal s As String) As Boolean
            SkipSpace()
            Return String.CompareOrdinal(_text, _pos, s, 0, s.Length) = 0
        End Function

        Private Function Accept(ByVal s As String) As Boolean
            If Peek(s) Then
                _pos += s.Length
                Return True
            End If
            Return False
        End Function

        Private Function Comparison() As Object
            Dim left = Concat()
            For Each op In {"<>", "<=", ">=", "=", "<", ">"}
                If Accept(op) Then
                    Dim right = Concat()
                    If Not _evaluate Then Return False
                    Dim c As Integer
                    If TypeOf left Is String OrElse TypeOf right Is String Then
                        c = String.Compare(ToText(left), ToText(right), StringComparison.OrdinalIgnoreCase)
                    Else
                        c = ToNumber(left).CompareTo(ToNumber(right))
                    End If
                    Select Case op
                        Case "<>" : Return c <> 0
                        Case "<=" : Return c <= 0
                        Case ">=" : Return c >= 0
                        Case "=" : Return c = 0
                        Case "<" : Return c < 0
                        Case Else : Return c > 0
                    End Select
                End If
            Next
            Return left
        End Function

        Private Function Concat() As Object
            Dim v = Additive()
            While Accept("&")
                Dim r = Additive()
                v = ToText(v) & ToText(r)
            End While
            Return v
        End Function

        Private Function Additive() As Object
            Dim v = Multiplicative()
            Do
                If Accept("+") Then
                    v = ToNumber(v) + ToNumber(Multiplicative())
                ElseIf Accept("-") Then
                    v = ToNumber(v) - ToNumber(Multiplicative())
                Else
                    Return v
                End If
            Loop
        End Function

        Private Function Multiplicative() As Object
            Dim v = Unary()
            Do
                If Accept("*") Then
                    v = ToNumber(v) * ToNumber(Unary())
                ElseIf Accept("/") Then
                    Dim d = ToNumber(Unary())
                    ' Dividing by zero yields 0 in this stub, unlike Visio, which gives the
                    ' #DIV/0! error.
                    v = If(d = 0, 0.0, ToNumber(v) / d)
                Else
                    Return v
                End If
            Loop
        End Function

        Private Function Unary() As Object
            If Accept("-") Then Return -ToNumber(Unary())
            If Accept("+") Then Return ToNumber(Unary())
            Return Primary()
        End Function

        Private Function Primary() As Object
            SkipSpace()
            If _pos >= _text.Length Then Fail()
            Dim c = _text(_pos)
            If c = """"c Then Return StringLiteral()
            If Char.IsDigit(c) OrElse c = "."c Then Return NumberLiteral()
            If Accept("(") Then
                Dim v = Comparison()
                If Not Accept(")") Then Fail()
                Return v
            End If
            Dim name = Identifier()
            If name.Length = 0 Then Fail()
            If Accept("(") Then Return CallFunction(name.ToUpperInvariant())
            Select Case name.ToUpperInvariant()
                Case "TRUE" : Return True
                Case "FALSE" : Return False
            End Select
            Return Reference(name)
        End Function

        Private Function StringLiteral() As String
            Dim sb As New System.Text.StringBuilder()
            _pos += 1
            Do
                If _pos >= _text.Length Then Fail()
                If _text(_pos) = """"c Then
                    If _pos + 1 < _text.Length AndAlso _text(_pos + 1) = """"c Then
                        sb.Append(""""c)
                        _pos += 2
                    Else
                        _pos += 1
                        Return sb.ToString()
                    End If
                Else
                    sb.Append(_text(_pos))
                    _pos += 1
                End If
            Loop
        End Function

        Private Function NumberLiteral() As Double
            Dim start = _pos
            While _pos < _text.Length AndAlso (Char.IsDigit(_text(_pos)) OrElse _text(_pos) = "."c)
                _pos += 1
            End While
            If _pos < _text.Length AndAlso (_text(_pos) = "e"c OrElse _text(_pos) = "E"c) AndAlso _pos + 1 < _text.Length AndAlso (Char.IsDigit(_text(_pos + 1)) OrElse _text(_pos + 1) = "-"c) Then
                _pos += 2
                While _pos < _text.Length AndAlso Char.IsDigit(_text(_pos))
                    _pos += 1
                End While
            End If
            Dim number As Double
            If Not Double.TryParse(_text.Substring(start, _pos - start), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Fail()
            ' An optional unit: "0 deg", "25.4 mm", "1 in".
            Dim save = _pos
            SkipSpace()
            If Accept("""") Then Return number
            Dim unitStart = _pos
            While _pos < _text.Length AndAlso Char.IsLetter(_text(_pos))
                _pos += 1
            End While
            Dim unit = _text.Substring(unitStart, _pos - unitStart)
            If unit.Length = 0 Then
                _pos = save
                Return number
            End If
            Dim factor = UnitFactor(unit)
            If Double.IsNaN(factor) Then Fail()
            Return number * factor
        End Function

        Private Function Identifier() As String
            SkipSpace()
            Dim start = _pos
            While _pos < _text.Length AndAlso (Char.IsLetterOrDigit(_text(_pos)) OrElse _text(_pos) = "."c OrElse _text(_pos) = "_"c OrElse _text(_pos) = "!"c _
                OrElse _text(_pos) = "["c OrElse _text(_pos) = "]"c)
                _pos += 1
            End While
            Return _text.Substring(start, _pos - start)
        End Function

        Private Function Arguments() As List(Of Object)
            Dim args As New List(Of Object)
            If Accept(")") Then Return args
            Do
                args.Add(Comparison())
                If Accept(")") Then Return args
                If Not Accept(",") Then Fail()
            Loop
        End Function

        Private Function CallFunction(ByVal name As String) As Object
            Dim args = Arguments()
            ' Any function name parses, so Check passes a misspelled or unknown function. At
            ' evaluation, every name other than the six handled below gives 0 in this stub. Visio,
            ' by contrast, refuses an unknown function name with #NAME?, and real functions such
            ' as SUM or MAX compute values there.
            If Not _evaluate Then Return 0.0
            Select Case name
                Case "INDEX"
                    ' INDEX(n, "a;b;c"[, delimiter]): the n-th item (0-based), "" past the end.
                    Dim items = ToText(args(1)).Split(New String() {If(args.Count > 2, ToText(args(2)), ";")}, StringSplitOptions.None)
                    Dim n = CInt(Math.Truncate(ToNumber(args(0))))
                    Return If(n >= 0 AndAlso n < items.Length, items(n), "")
                Case "LOOKUP"
                    ' LOOKUP(key, "a;b;c"[, delimiter]): the 0-based index of key in the list, ignoring
                    ' case; -1 when it isn't there or holds the delimiter.
                    Dim delimiter = If(args.Count > 2, ToText(args(2)), ";")
                    Dim key = ToText(args(0))
                    If key.Contains(delimiter) Then Return -1.0
                    Dim found = Array.FindIndex(ToText(args(1)).Split(New String() {delimiter}, StringSplitOptions.None), Function(item) String.Equals(item, key, StringComparison.OrdinalIgnoreCase))
                    Return CDbl(found)
                Case "SHAPETEXT"
                    Return ToText(args(0))
                Case "IF"
                    Return If(ToBoolean(args(0)), args(1), If(args.Count > 2, args(2), False))
                Case "STRSAME"
                    Return String.Equals(ToText(args(0)), ToText(args(1)), If(args.Count > 2 AndAlso ToBoolean(args(2)), StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
                Case "NOT"
                    Return Not ToBoolean(args(0))
            End Select
            ' Functions with effects (QUEUEMARKEREVENT, RUNADDON, SETF, ...) act only when an action
            ' runs; read as a value they give 0, as Visio shows them.
            Return 0.0
        End Function

        ''' <summary>A reference to another cell: "Width", "Prop.PartNumber.Format", "Sheet.5!theText".</summary>
        Private Function Reference(ByVal name As String) As Object
            Dim address As CellNames.Address
            Dim bang = name.IndexOf("!"c)
            Dim local = If(bang >= 0, name.Substring(bang + 1), name)
            If bang < 0 AndAlso Not CellNames.TryParse(local, address) Then Fail()
            If Not _evaluate Then Return 0.0
            Dim sheet = _cell.Shape
            If bang >= 0 Then sheet = sheet.FindSheet(name.Substring(0, bang))
            If sheet Is Nothing Then Return "#REF!"
            If local = "theText" Then Return sheet.Text
            Dim target = sheet.TryCell(local)
            If target Is Nothing Then Return "#REF!"
            Return target.Value()
        End Function

        Friend Shared Function ToNumber(ByVal v As Object) As Double
            If TypeOf v Is Double Then Return CDbl(v)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
            Dim s = CStr(v).Trim()
            If s.Length = 0 Then Return 0
            Try
                Dim r = New VisioFormula(s, Nothing, True).Run()
                If TypeOf r Is Double Then Return CDbl(r)
                If TypeOf r Is Boolean Then Return If(CBool(r), 1.0, 0.0)
            Catch ex As COMException
                Return 0
            End Try
            Return 0
        End Function

        Friend Shared Function ToText(ByVal v As Object) As String
            If TypeOf v Is Double Then Return FormatNumber(CDbl(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            Return CStr(v)
        End Function

        Friend Shared Function ToBoolean(ByVal v As Object) As Boolean
            If TypeOf v Is String Then
                Dim s = CStr(v)
                If s.Equals("TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
                If s.Equals("FALSE", StringComparison.OrdinalIgnoreCase) OrElse s.Length = 0 Then Return False
            End If
            Return ToNumber(v) <> 0
        End Function

        Friend Shared Function FormatNumber(ByVal d As Double) As String
            Return Math.Round(d, 10).ToString("0.##########", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Internal units per unit: inches for lengths, radians for angles; NaN if unknown.</summary>
        Friend Shared Function UnitFactor(ByVal unit As String) As Double
            ' Only these unit spellings are known in this stub. Visio accepts further units, such
            ' as yd, km or pc, but here any other unit after a number makes NumberLiteral fail
            ' with #NAME?.
            Select Case unit.ToLowerInvariant()
                Case "in", "inch", "inches", """" : Return 1
                Case "mm" : Return 1 / 25.4
                Case "cm" : Return 1 / 2.54
                Case "m" : Return 1 / 0.0254
                Case "ft" : Return 12
                Case "pt" : Return 1 / 72
                Case "deg" : Return Math.PI / 180
                Case "rad" : Return 1
            End Select
            Return Double.NaN
        End Function

        ''' <summary>The factor of a unit given as Visio's unit code or as a name; 1 for none.</summary>
        Private Shared Function Factor(ByVal units As Object) As Double
            If units Is Nothing Then Return 1
            If TypeOf units Is String Then
                Dim s = CStr(units).Trim()
                If s.Length = 0 Then Return 1
                Dim f = UnitFactor(s)
                Return If(Double.IsNaN(f), 1, f)
            End If
            ' Only these five unit codes are converted in this stub. Any other code, such as
            ' Visio's visFeet or visPoints, gives factor 1 here, so FromInternal and ToInternal
            ' pass the value through unchanged, where Visio would convert it.
            Select Case CInt(units)
                Case 65 : Return 1                 ' visInches
                Case 70 : Return 1 / 25.4          ' visMillimeters
                Case 69 : Return 1 / 2.54          ' visCentimeters
                Case 81 : Return Math.PI / 180     ' visDegrees
                Case 83 : Return 1                 ' visRadians
            End Select
            Return 1
        End Function

        Friend Shared Function FromInternal(ByVal value As Double, ByVal units As Object) As Double
            Return value / Factor(units)
        End Function

        Friend Shared Function ToInternal(ByVal value As Double, ByVal units As Object) As Double
            Return value * Factor(units)
        End Function
    End Class

End Namespace
