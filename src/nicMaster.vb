' Describes one Visio master as a catalogue of products. Assigning Master reads the master's first
' shape and qualifying sub-shapes, splitting their semicolon-separated description and part-number
' lists into nicProduct entries grouped by range. After parsing, the live master reference is
' dropped, and later lookups go back to the stencil through the first product's StencilFullName
' and the master name. Stencil name and title come from the assigned Document while it is in a
' normal state, otherwise from the first product. A master icon bitmap is exported to a temp file
' when no product carries an image.
Imports System.ComponentModel
Imports System.Drawing
Imports Microsoft.Office.Interop

Public Class nicMaster

    Private _master As Visio.Master

    Private _name As String = ""
    Private _productLine As String = ""
    ''' <summary>
    ''' Maps range text to the products with that range, kept sorted by range text; addPart fills it
    ''' together with _partNumberList.
    ''' </summary>
    Private _rangeList As New SortedList(Of String, List(Of nicProduct))
    Private _partNumberList As New List(Of nicProduct)
    Private _subPartNumberList As New List(Of nicProduct)

    <[ReadOnly](True)> _
    <Category("General")> _
    <Description("Full description of master")> _
    <DefaultValue("")> _
    <Bindable(False)> _
    <Browsable(True)> _
    Public ReadOnly Property FullDescription() As String
        Get
            Return _name & " : " & _productLine
        End Get
    End Property

    <DefaultValue("")> _
    <Bindable(False)> _
    <Category("General")> _
    <Description("Visio Master")> _
    <[ReadOnly](True)> _
    <Browsable(False)> _
    Public Property Master() As Visio.Master

        Get
            ' Once the setter has finished, _master is Nothing, so the master is looked up by name
            ' in the stencil. The Documents lookup needs that stencil to be open. With no products
            ' the full name is empty and this returns _master.
            If StencilFullName.Length > 0 Then
                Return Globals.ThisAddIn.Application.Documents(StencilFullName).Masters(Name)
            Else
                Return _master
            End If

        End Get
        Set(ByVal value As Visio.Master)
            _master = value
            _name = _master.NameU
            Try
                ' Only the master's first shape is examined; if that shape has no Prop.Range cell,
                ' the master yields no products at all.
                Dim shp As Visio.Shape = _master.Shapes(1)
                If Not shp.CellExistsU("Prop.Range", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
                    addPart(shp)
                    ' Sub-shapes with a product line and a positive quantity go into the same
                    ' product and range lists as the main shape.
                    For Each s As Visio.Shape In shp.Shapes
                        If IsNicShape(s) AndAlso Not s.CellExistsU("Prop.Quantity", Visio.VisExistsFlags.visExistsAnywhere) = 0 AndAlso s.Cells("Prop.Quantity").ResultIU > 0 Then
                            addPart(s)
                        End If
                    Next
                    ' The first product that has an image supplies _image.
                    For Each product As nicProduct In Products
                        If product.Image IsNot Nothing Then
                            _image = product.Image
                            Exit For
                        End If
                    Next
                    ' setMyImage uses _master, so it has to run before the reference is cleared
                    ' just below; addPart depends on _master in the same way.
                    If _image Is Nothing And _imageArray Is Nothing Then setMyImage()
                End If
                ' Drops the live master reference after parsing, so the getter resolves it through
                ' the stencil from here on.
                _master = Nothing

            Catch ex As Exception
                ' Setup errors are shown in a message box rather than logged, and in that case
                ' _master stays set because the line above was skipped.
                MsgBox(ex.Message.ToString)
            End Try

        End Set

    End Property
    Private _document As Visio.Document
    Private Sub addPart(ByVal shp As Visio.Shape)
        Try
            ' Sub-shapes reach this method without any range check, so those without Prop.Range
            ' are ignored here.
            If shp.CellExistsU("Prop.Range", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then Exit Sub
            Dim rng As String = shp.Cells("Prop.Range").ResultStr("")
            ' Each shape that has a range overwrites this, so after the sub-shapes it holds the
            ' product line of the last one processed.
            _productLine = shp.Cells("Prop.ProductLine").ResultStr("")
            ' The .Format cells hold the choice lists, and entry i of each list forms product i.
            ' For example, "A;B;C" with "1;2" gives two products, because a description without a
            ' matching part number is skipped.
            Dim descriptions() As String = Split(shp.Cells("Prop.ProductDescription.Format").ResultStr(""), ";")
            Dim prtNumbers() As String = Split(shp.Cells("Prop.PartNumber.Format").ResultStr(""), ";")
            ' Width and height lists are optional and start empty, so missing cells leave product
            ' sizes unset.
            Dim widths As String() = New String() {}
            Dim heights As String() = New String() {}

            If Not shp.CellExistsU("User.WidthList", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then widths = Split(shp.Cells("User.WidthList").ResultStr(""), ";")
            If Not shp.CellExistsU("User.HeightList", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then heights = Split(shp.Cells("User.HeightList").ResultStr(""), ";")

            For i As Integer = 0 To descriptions.Length - 1
                If prtNumbers.Length > i Then
                    Dim product As New nicProduct
                    product.Index = i
                    product.Description = descriptions(i)
                    product.PartNumber = prtNumbers(i)
                    product.Range = rng
                    product.MasterName = _master.NameU
                    product.ProductLine = _productLine
                    product.StencilName = _master.Document.Name
                    product.StencilFullName = _master.Document.FullName
                    product.StencilTitle = _master.Document.Title
                    ' Back reference from each product to the master that created it.
                    product.Master = Me

                    ' The first product of a range creates that range's list; later products are
                    ' appended to it.
                    If Not _rangeList.ContainsKey(rng) Then
                        Dim productList As New List(Of nicProduct)
                        productList.Add(product)
                        _rangeList.Add(rng, productList)
                    Else
                        Dim productList As List(Of nicProduct) = _rangeList.Item(rng)
                        productList.Add(product)
                        _rangeList(rng) = productList
                    End If
                    ' Sizes are taken from the same index, and only when the list is long enough.
                    If widths.Length > i Then product.Width = widths(i)
                    If heights.Length > i Then product.Height = heights(i)
                    _partNumberList.Add(product)

                End If
            Next
        Catch ex As Exception
            ' Failures are only logged, and products added before the failure remain in both
            ' lists.
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A shape counts as a product shape here exactly when it has a Prop.ProductLine cell.
    ''' </summary>
    Private Function IsNicShape(ByVal shp As Visio.Shape) As Boolean
        Dim rtnBool As Boolean = False

        If shp.CellExistsU("Prop.ProductLine", Visio.VisExistsFlags.visExistsAnywhere) = 0 Then
            rtnBool = False
        Else
            rtnBool = True
        End If

        Return rtnBool
    End Function

    <[ReadOnly](True)> _
    <Browsable(True)> _
    <DefaultValue("")> _
    <Description("Universal name of the Visio master")> _
    <Category("General")> _
    <Bindable(False)> _
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get

    End Property

    <DefaultValue("")> _
    <Description("Product line")> _
    <Category("General")> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Browsable(False)> _
    Public ReadOnly Property ProductLine() As String
        Get
            Return _productLine
        End Get

    End Property

    <DefaultValue("")> _
    <Description("Ranges")> _
    <Category("General")> _
    <Browsable(False)> _
    <Bindable(False)> _
    <[ReadOnly](True)> _
    Public ReadOnly Property Ranges() As SortedList(Of String, List(Of nicProduct))
        Get
            Return _rangeList
        End Get
    End Property

    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Category("General")> _
    <Description("Number of ranges")> _
    <DefaultValue("")> _
    <Browsable(True)> _
    Public ReadOnly Property CountOfRanges() As Integer
        Get
            Return _rangeList.Count
        End Get

    End Property

    <Bindable(False)> _
    <[ReadOnly](True)> _
    <Category("General")> _
    <Browsable(False)> _
    <DefaultValue("")> _
    <Description("Products")> _
    Public ReadOnly Property Products() As List(Of nicProduct)
        Get
            Return _partNumberList
        End Get

    End Property

    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Category("General")> _
    <Browsable(False)> _
    <DefaultValue("")> _
    <Description("Sub Products")> _
    Public ReadOnly Property SubProducts() As List(Of nicProduct)
        Get
            Return _subPartNumberList
        End Get

    End Property

    <Bindable(False)> _
    <[ReadOnly](True)> _
    <Category("General")> _
    <Browsable(True)> _
    <DefaultValue("")> _
    <Description("Number of part numbers")> _
    Public ReadOnly Property CountOfProducts() As Integer
        Get
            Return _partNumberList.Count
        End Get

    End Property

    <[ReadOnly](True)> _
    <Browsable(False)> _
    <Bindable(False)> _
    <Category("General")> _
    <DefaultValue("")> _
    <Description("Visio document")> _
    Public WriteOnly Property Document() As Visio.Document
        Set(ByVal value As Visio.Document)
            _document = value
        End Set

    End Property

    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Browsable(True)> _
    <Category("General")> _
    <DefaultValue("")> _
    <Description("Visio stencil")> _
    Public ReadOnly Property StencilName() As String
        Get
            ' Uses the assigned document while it is set and its Stat is 0. Otherwise it falls
            ' back to the first product, or to an empty string when there are no products.
            If _document IsNot Nothing AndAlso _document.Stat = 0 Then
                Return _document.Name
            Else
                If _partNumberList.Count = 0 Then Return ""
                Return _partNumberList.First.StencilName
            End If
        End Get

    End Property
    <[ReadOnly](True)> _
    <Browsable(True)> _
    <Bindable(False)> _
    <Category("General")> _
    <DefaultValue("")> _
    <Description("Universal full name of the Visio stencil")> _
    Public ReadOnly Property StencilFullName() As String
        Get
            ' Unlike StencilName, this ignores the assigned document. The Master getter depends on
            ' it being empty exactly when there are no products.
            If _partNumberList.Count = 0 Then Return ""
            Return _partNumberList.First.StencilFullName

        End Get

    End Property
    <[ReadOnly](True)> _
    <Browsable(True)> _
    <Bindable(False)> _
    <Category("General")> _
    <DefaultValue("")> _
    <Description("Visio stencil title")> _
    Public ReadOnly Property StencilTitle() As String
        Get
            If _document IsNot Nothing AndAlso _document.Stat = 0 Then
                Return _document.Title
            Else
                If _partNumberList.Count = 0 Then Return ""
                Return _partNumberList.First.StencilTitle
            End If
        End Get

    End Property
    <[ReadOnly](True)> _
    <Browsable(False)> _
    <Bindable(False)> _
    <Category("General")> _
    <DefaultValue("")> _
    <Description("Local master")> _
    Public ReadOnly Property LocalMaster() As Visio.Master
        Get
            Dim rtnMaster As Visio.Master = Nothing
            ' Document must be assigned first. Each master's Name is compared with the stored
            ' NameU, and the result is Nothing when none matches.
            For Each m As Visio.Master In _document.Masters
                If m.Name = _name Then
                    rtnMaster = m
                    Exit For
                End If
            Next
            Return rtnMaster
        End Get

    End Property

    Private _imageArray() As Byte
    Private _image As Image
    <[ReadOnly](True)> _
    <Browsable(False)> _
    <Bindable(False)> _
    <Category("General")> _
    <DefaultValue("")> _
    <Description("Image")> _
    Public ReadOnly Property Image() As Image
        Get
            ' Reads from the first product, not from _image or the exported icon bytes.
            If Products.Count > 0 Then Return Products.First.Image
            Return Nothing

        End Get

    End Property

    Private Sub setMyImage()
        Try
            Dim tmpName As String

            ' GetTempFileName creates an empty .tmp file. That file is deleted and its name reused
            ' with a .bmp extension for the export.
            tmpName = My.Computer.FileSystem.GetTempFileName
            If IO.File.Exists(tmpName) Then IO.File.Delete(tmpName)

            tmpName = tmpName.Replace(".tmp", ".bmp")
            If IO.File.Exists(tmpName) Then IO.File.Delete(tmpName)

            ' Exports the master's icon to the bitmap file, passing the first entry of the stencil
            ' document's Colors collection.
            _master.ExportIcon(tmpName, 2, _
                               _master.Document.Colors.Item(1))

            Dim fs As New IO.FileStream(tmpName, IO.FileMode.Open)
            Dim binaryReader As New IO.BinaryReader(fs)
            ' Reads the whole file into _imageArray. Closing the reader also closes the stream,
            ' which frees the file so it can be deleted.
            _imageArray = binaryReader.ReadBytes(CInt(fs.Length))
            binaryReader.Close()

            IO.File.Delete(tmpName)
        Catch ex As Exception
            ' On failure the error is logged and shown, and the user is asked to clear temp files.
            ' The temp folder is opened only while the TempFolderOpened flag is unset, and the
            ' flag is set immediately.
            LogException(ex)
            DisplayException(_master.Application, ex)
            MsgBox("You have probably reached the maximum number of temporay files, so please delete all *.tmp files that are not in use before todays date in " & IO.Path.GetTempPath, MsgBoxStyle.Exclamation, "Urgent - Attention required")
            If Not Globals.ThisAddIn.TempFolderOpened Then
                Globals.ThisAddIn.TempFolderOpened = True
                Process.Start(IO.Path.GetTempPath)

            End If

        End Try
    End Sub


End Class
