' Wraps one Visio shape on a drawing and caches what a parts list needs from it: name, GUID, page,
' product data, quantity and position. Assigning Shape does the reading, asking the owning
' nicDrawing whether the shape is a product shape. It then calls CheckConnection, which finds a
' parent (a containing group or a connection target), links the shape's Prop.Location cell to it
' and takes a position from the drawing. The constructor sets the drawing before the shape because
' the Shape setter calls into it. FullDescription combines the position with the product
' description or the shape name.
Imports Microsoft.Office.Interop

Public Class nicItem
    Private _shape As Visio.Shape
    Private _drawing As nicDrawing
    ''' <summary>
    ''' Set only when the drawing recognises the shape as a product shape; FullDescription uses it
    ''' to pick product text over the shape name.
    ''' </summary>
    Private _isNicShape As Boolean = False
    Private _name As String = ""
    Private _guid As String = ""

    Private _parentGuid As String
    Public ReadOnly Property ParentUniqueID() As String
        Get
            Return _parentGuid
        End Get
    End Property


    Private _position As Integer
    Public ReadOnly Property Position() As Integer
        Get
            Return _position
        End Get
    End Property

    Private _quantity As Integer
    Public ReadOnly Property Quantity() As Integer
        Get
            Return _quantity
        End Get
    End Property

    ''' <summary>
    ''' The Shape setter replaces this with a fresh instance when a product shape has a master;
    ''' otherwise the empty default stays.
    ''' </summary>
    Private _nicMaster As New nicMaster
    Public ReadOnly Property NICMaster() As nicMaster
        Get
            Return _nicMaster
        End Get
    End Property

    Private _nicProduct As New nicProduct
    Public ReadOnly Property NICProduct() As nicProduct
        Get
            Return _nicProduct
        End Get
    End Property

    Private _page As Visio.Page
    Public ReadOnly Property Page() As Visio.Page
        Get
            Return _page
        End Get
    End Property


    Public Property Shape() As Visio.Shape
        Get
            Return _shape

        End Get
        Set(ByVal value As Visio.Shape)
            _shape = value

            Try
                _name = _shape.NameU
                ' visGetOrMakeGUID creates and stores a GUID on the shape when it has none, so
                ' UniqueID is filled for any shape that gets this far.
                _guid = _shape.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)
                _page = _shape.ContainingPage

                If _drawing.IsNicShape(_shape) Then
                    _isNicShape = True
                    If _shape.Master IsNot Nothing Then
                        _nicMaster = New nicMaster
                        _nicMaster.Document = _shape.Document
                        ' Assigning Master makes the nicMaster parse the master's shape into its
                        ' product and range lists straight away.
                        _nicMaster.Master = _shape.Master
                    End If
                    _nicProduct.ProductLine = _shape.Cells("Prop.ProductLine").ResultStr("")
                    If _shape.CellExistsU("Prop.Range", Visio.VisExistsFlags.visExistsAnywhere) Then
                        _nicProduct.Range = _shape.Cells("Prop.Range").ResultStr("")
                    Else
                        ' Shapes without a Prop.Range cell get the literal range "n/a".
                        _nicProduct.Range = "n/a"
                    End If

                    _nicProduct.Description = _shape.Cells("Prop.ProductDescription").ResultStr("")

                    _nicProduct.PartNumber = _shape.Cells("Prop.PartNumber").ResultStr("")
                    _nicProduct.StencilName = _shape.Document.Name
                    _nicProduct.StencilFullName = _shape.Document.FullName
                    If Not _shape.CellExistsU("Prop.Quantity", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                        ' ResultIU reads the value as a number and CInt rounds it, so a stored 2.6
                        ' gives a quantity of 3.
                        _quantity = CInt(_shape.Cells("Prop.Quantity").ResultIU)
                    Else
                        _quantity = 0
                    End If
                    If Not _shape.CellExistsU("Prop.Position", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                        ' The position is read as text and converted with CInt, so a non-numeric
                        ' value throws; the Catch handles it and CheckConnection is then skipped.
                        _position = CInt(_shape.Cells("Prop.Position").ResultStr(""))
                    Else
                        _position = 0
                    End If

                Else
                    ' Shapes that are not product shapes count as one item each and carry no
                    ' product data.
                    _quantity = 1
                End If
                ' Runs on every assignment, so the parent and position follow the shape's current
                ' group membership or connections.
                CheckConnection()
            Catch ex As Exception
                LogException(ex)
                DisplayException(Globals.ThisAddIn.Application, ex)
            End Try
        End Set
    End Property

    Public Property UPosition() As String
        Get
            Return _uPosition
        End Get
        Set(ByVal value As String)
            _uPosition = value
            ' Numeric input is normalised. "0" becomes an empty string when a positive Position
            ' already exists. Otherwise a single digit is padded, e.g. "5" becomes "05", and
            ' written as a quoted string formula into Prop.UPosition when that cell exists.
            If IsNumeric(_uPosition) Then
                If CInt(_uPosition) = 0 And _position > 0 Then
                    _uPosition = ""
                Else
                    If _uPosition.Length = 1 Then
                        _uPosition = "0" & _uPosition
                    End If
                    If Not _shape.CellExistsU("Prop.UPosition", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then _shape.Cells("Prop.UPosition").FormulaU = "=""" & _uPosition & """"
                End If
            Else
                ' Non-numeric input, such as the empty string CheckConnection passes for
                ' unconnected shapes, is written without padding.
                If _shape.CellExistsU("Prop.UPosition", Visio.VisExistsFlags.visExistsAnywhere) < 0 Then _shape.Cells("Prop.UPosition").FormulaU = "=""" & _uPosition & """"
            End If
        End Set
    End Property

    Private _uPosition As String = ""
    Public ReadOnly Property FullDescription() As String
        Get
            ' Prefix priority: a non-empty UPosition comes first, then a positive Position
            ' formatted to two digits (7 gives "07 : ..."), otherwise no prefix. The text after
            ' the prefix is the product description for product shapes and the shape name for
            ' others.
            If _uPosition.Length = 0 Then
                If _position > 0 Then
                    If _isNicShape Then
                        Return Format(_position, "00") & " : " & _nicProduct.FullDescription
                    Else
                        Return Format(_position, "00") & " : " & _shape.Name
                    End If
                Else
                    If _isNicShape Then
                        Return _nicProduct.FullDescription
                    Else
                        Return _shape.Name
                    End If
                End If
            Else
                If _isNicShape Then
                    Return _uPosition & " : " & _nicProduct.FullDescription
                Else
                    Return _uPosition & " : " & _shape.Name
                End If

            End If
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property UniqueID() As String
        Get
            Return _guid
        End Get
    End Property

    Private _parentShape As Visio.Shape
    Public Property ParentShape() As Visio.Shape
        Get
            Return _parentShape
        End Get
        Set(ByVal value As Visio.Shape)
            _parentShape = value
            Try
                ' Clearing the parent blanks the Location formula. With a parent set, Location
                ' follows the parent's text through a ShapeText reference, so it updates when that
                ' text changes.
                If _parentShape Is Nothing Then
                    _shape.Cells("Prop.Location").FormulaU = "="
                    _parentGuid = ""
                Else
                    _shape.Cells("Prop.Location").FormulaU = "=ShapeText(" & _parentShape.NameID & "!theText,84)"
                    _parentGuid = _parentShape.UniqueID(Visio.VisUniqueIDArgs.visGetOrMakeGUID)
                End If
            Catch ex As Exception
                LogException(ex)
                DisplayException(Globals.ThisAddIn.Application, ex)
            End Try
        End Set
    End Property

    Private _parentCell As Visio.Cell
    Public Function CheckConnection() As Boolean
        ' A missing shape, or one whose Stat is not 0, is reported as unconnected without touching
        ' any cells.
        If _shape Is Nothing Then Return False
        If Not _shape.Stat = 0 Then Return False
        Try

            ' A shape inside a group takes the group as its parent and returns before any position
            ' is read.
            If TypeOf _shape.Parent Is Visio.Shape Then
                Me.ParentShape = CType(_shape.Parent, Visio.Shape)
                Return True
            ElseIf _shape.Connects.Count > 0 Then

                ' The parent is reassigned only when it changes, because each assignment rewrites
                ' the Location formula. Connects is indexed from 1.
                If Me.ParentShape IsNot _shape.Connects(1).ToSheet Then Me.ParentShape = _shape.Connects(1).ToSheet
                _parentCell = _shape.Connects(1).ToCell
                ' If the first connection ends on something other than a connection point and a
                ' second connection exists, the second connection supplies the parent and cell
                ' instead.
                If Not _parentCell.Section = Visio.VisSectionIndices.visSectionConnectionPts And _shape.Connects.Count > 1 Then
                    If Me.ParentShape IsNot _shape.Connects(2).ToSheet Then Me.ParentShape = _shape.Connects(2).ToSheet
                    _parentCell = _shape.Connects(2).ToCell
                End If
                ' Prop.UPosition takes precedence over Prop.Position; the drawing derives either
                ' value from the cell the shape is glued to.
                If Not _shape.CellExistsU("Prop.UPosition", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                    Me.UPosition = _drawing.GetUPosition(_parentCell)
                ElseIf Not _shape.CellExistsU("Prop.Position", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                    _position = _drawing.GetPosition(_parentCell)
                    ' The cell is written only when its current text differs from the computed
                    ' position.
                    If Not _shape.Cells("Prop.Position").ResultStr("") = CStr(_position) Then _shape.Cells("Prop.Position").FormulaU = "=""" & CStr(_position) & """"
                    If Not _parentShape.CellExistsU("Prop.ProductLine", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                        ' A 2-D shape whose product line matches a "Voice Connectivity" parent is
                        ' rotated to follow it: 0 deg on a horizontal parent, -90 deg otherwise.
                        If _shape.OneD = 0 And _parentShape.Cells("Prop.ProductLine").ResultStr("") = _shape.Cells("Prop.ProductLine").ResultStr("") And _parentShape.Cells("Prop.ProductLine").ResultStr("") = "Voice Connectivity" Then
                            If _drawing.IsHorizontal(_parentShape) Then
                                _shape.Cells("Angle").FormulaU = "0 deg"
                            Else
                                _shape.Cells("Angle").FormulaU = "-90 deg"
                            End If
                        End If
                    End If
                End If
                Return True
            Else
                ' With no group and no connections, the position is cleared to 0 and UPosition
                ' goes through its setter as an empty string.
                Me.UPosition = ""
                _position = 0
                Return False
            End If
        Catch ex As Exception
            LogException(ex)
            DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

        ' Every path inside the Try returns, so this is reached only after an exception has been
        ' caught.
        Return False
    End Function

    Private _imageArray() As Byte

    Sub New(ByVal dwg As nicDrawing, ByVal shp As Visio.Shape)
        ' This must come before the Shape assignment, whose setter calls _drawing.IsNicShape, and
        ' CheckConnection also relies on the drawing.
        _drawing = dwg
        Me.Shape = shp

    End Sub
End Class
