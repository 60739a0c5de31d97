' Reads product catalog data from Visio stencil masters and indexes it for lookup.
' nicProducts.AddProducts walks an array of open stencil names and keeps only documents whose
' Company equals a fixed string. It hands each of those to AddProduct, which wraps each qualifying
' master in a nicMaster. It then files that master's products into sorted indexes by part number,
' prefix, range, product line, master universal name and stencil. nicProduct is mostly a property
' holder for a property grid, but setting PartNumber also derives Prefix, and reading Image lazily
' loads an embedded JPEG named after the part number. Every index holds the same nicProduct
' instances, so a change to one product shows in every list that contains it.
Imports Microsoft.Office.Interop.Visio
Imports Microsoft.Office.Tools.Ribbon
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.IO
Imports System.Reflection
''' <summary>
''' ReadOnly(True) on each property only affects the property grid; the setters stay public, and
''' other code uses them to fill the object.
''' </summary>
Public Class nicProduct


    Public Sub New()
        ' The image starts empty so that the first read of Image triggers the resource lookup.
        _image = Nothing
    End Sub
    ''' <summary>
    ''' Browsable(False) keeps this back-reference to the owning master out of the property grid.
    ''' </summary>
    <Browsable(False)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Nic Master")> _
    Public Property Master As nicMaster
        Get
            Return _master
        End Get
        Set(ByVal acMaster As nicMaster)
            _master = acMaster
        End Set
    End Property

    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Full description of product")> _
    Public ReadOnly Property FullDescription As String
        Get
            ' Joins the part number and description, so part number ABC.123 with description Patch
            ' panel gives "ABC.123 : Patch panel". An unset part number concatenates as empty,
            ' leaving a leading " : ".
            Return _partNumber & " : " & _description
        End Get
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Product index")> _
    Public Property Index As Integer
        Get
            Return _index
        End Get
        Set(ByVal acIndex As Integer)
            _index = acIndex
        End Set
    End Property
    Private _description As String
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Product description")> _
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(ByVal acdescription As String)
            _description = acdescription
        End Set
    End Property
    ''' <summary>
    ''' _prefix has no setter of its own. Only the PartNumber setter writes it, so it stays Nothing
    ''' until a part number is assigned.
    ''' </summary>
    Private _prefix As String
    Private _partNumber As String
    Private _range As String
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Product range")> _
    Public Property Range As String
        Get
            Return _range
        End Get
        Set(ByVal acRange As String)
            _range = acRange
        End Set
    End Property
    Private _masterName As String
    Private _stencilName As String
    Private _stencilFullName As String
    Private _stencilTitle As String
    Private _productLine As String
    ''' <summary>
    ''' Width and Height start as empty strings, while the other text fields stay Nothing until they
    ''' are set.
    ''' </summary>
    Private _width As String = ""
    Private _height As String = ""
    Private _index As Integer
    Private _master As nicMaster
    Private _imageArray As Byte()
    Private _imageStream As Stream
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Universal name of the Visio stencil")> _
    Public Property StencilName As String
        Get
            Return _stencilName
        End Get
        Set(ByVal acStencilName As String)
            _stencilName = acStencilName
        End Set
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Universal full name of the Visio stencil")> _
    Public Property StencilFullName As String
        Get
            Return _stencilFullName
        End Get
        Set(ByVal acStencilFullName As String)
            _stencilFullName = acStencilFullName
        End Set
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Title of the Visio stencil")> _
    Public Property StencilTitle As String
        Get
            Return _stencilTitle
        End Get
        Set(ByVal acStencilTitle As String)
            _stencilTitle = acStencilTitle
        End Set
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Name of the Visio Master")> _
    Public Property MasterName As String
        Get
            Return _masterName
        End Get
        Set(ByVal acMasterName As String)
            _masterName = acMasterName
        End Set
    End Property
    <[ReadOnly](True)> _
    <Browsable(True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Part Number")> _
    Public Property PartNumber As String
        Get
            Return _partNumber
        End Get
        Set(ByVal acPartNumber As String)
            _partNumber = acPartNumber
            ' Prefix is the text before the first dot. "ABC.123" and "ABC.1.2" both give "ABC",
            ' and a part number with no dot gives the whole string. It is recomputed on every set,
            ' so Prefix always follows the current part number.
            _prefix = Split(_partNumber, ".")(0)
        End Set
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Part number prefix")> _
    Public ReadOnly Property Prefix As String
        Get
            Return _prefix
        End Get
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("General")> _
    <Description("Product Line")> _
    Public Property ProductLine As String
        Get
            Return _productLine
        End Get
        Set(ByVal acProductLine As String)
            _productLine = acProductLine
        End Set
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("Metrics")> _
    <Description("Width")> _
    Public Property Width As String
        Get
            Return _width
        End Get
        Set(ByVal acWidth As String)
            _width = acWidth
        End Set
    End Property
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DefaultValue("")> _
    <Category("Metrics")> _
    <Description("Height")> _
    Public Property Height As String
        Get
            Return _height
        End Get
        Set(ByVal acHeight As String)
            _height = acHeight
        End Set
    End Property
    ''' <summary>
    ''' Caches the loaded bitmap. It stays Nothing when no embedded resource matched.
    ''' </summary>
    Private _image As Image
    <Browsable(False)> _
   <[ReadOnly](True)> _
   <Bindable(False)> _
   <DefaultValue("")> _
   <Category("General")> _
   <Description("Image")> _
    Public ReadOnly Property Image As Image
        Get
            ' A product whose image resource is absent leaves _image as Nothing. Each later read
            ' of Image therefore repeats the full assembly search and returns Nothing again.
            If _image Is Nothing Then
                SetMyImage()
            End If
            Return _image
        End Get
    End Property
    Private Sub SetMyImage()
        Try
            'The pack URI is case-sensitive.
            Dim myUri = New Uri("/MineRo;component/Images/Products/" & _partNumber & ".jpg", UriKind.Relative)

            ' The resource name is built from the part number, so part number "ABC.123" looks for
            ' "MineRo.ABC.123.jpg", matched ignoring case.
            SetResourceImage("MineRo." & _partNumber & ".jpg")
        Catch ex As Exception
            ' Failures are both logged and shown to the Visio user. Image then returns whatever
            ' _image held, normally Nothing.
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first manifest resource whose full name equals resourceName, ignoring case, as
    ''' an open stream that the caller must close. Returns Nothing when no name matches, or after an
    ''' exception has been logged and shown.
    ''' </summary>
    Private Function GetResourceImageStream(resourceName As String) As Stream
        Try
            'The calling assembly must be this assembly
            Dim currentAssembly = Assembly.GetExecutingAssembly()
            Dim resourceNames = currentAssembly.GetManifestResourceNames
            'look for the resource by its name (ignoring the case) - e.g. MineRo.MyImageName.png
            For i As Integer = 0 To resourceNames.Length - 1
                ' Names are compared in full, so the caller must pass the dotted, prefixed
                ' resource name and not just the file name.
                If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                    Dim myStream = currentAssembly.GetManifestResourceStream(resourceNames(i))
                    If myStream IsNot Nothing Then
                        Return myStream
                    End If
                End If
            Next
        Catch ex As Exception
            'Something went wrong
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try

        'To get here means the resource was not found.
        Return Nothing
    End Function
    ''' <summary>
    ''' Loads the first case-insensitive name match into _image and returns at once. If no name
    ''' matches, _image is left unchanged.
    ''' </summary>
    Private Sub SetResourceImage(resourceName As String)
        'Try to get the embedded resource image with the specified name
        Try
            Dim currentAssembly = Assembly.GetExecutingAssembly()
            Dim resourceNames = currentAssembly.GetManifestResourceNames
            For i As Integer = 0 To resourceNames.Length - 1
                If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' Using disposes the stream on every exit path, including the early Exit Sub
                    ' below.
                    Using imageStream = currentAssembly.GetManifestResourceStream(resourceNames(i))
                        If imageStream IsNot Nothing Then
                            ' The outer Bitmap copies the pixels out of the one decoded from the
                            ' stream. A GDI+ bitmap built from a stream needs that stream kept
                            ' open, so the copy is what allows the stream to be closed here.
                            _image = New Bitmap(New Bitmap(imageStream))
                            imageStream.Close()
                            Exit Sub
                        End If
                        imageStream.Close()
                    End Using
                End If
            Next
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

End Class

''' <summary>
''' The ListOf properties return the live sorted lists rather than copies, so callers that modify
''' them change this object's state directly.
''' </summary>
Public Class nicProducts

    ''' <summary>
    ''' This list is reachable only through ListOfSubProducts, whose setter lets a caller replace it
    ''' wholesale.
    ''' </summary>
    Private subpartsList As New SortedList(Of String, nicProduct)
    ''' <summary>
    ''' Maps part number to product, only for part numbers longer than two characters; the first
    ''' product seen for a part number keeps the slot.
    ''' </summary>
    Private partsList As New SortedList(Of String, nicProduct)
    ''' <summary>
    ''' Maps each prefix to the products that share it, with each inner list keyed by full part
    ''' number.
    ''' </summary>
    Private prefixList As New SortedList(Of String, SortedList(Of String, nicProduct))
    ''' <summary>
    ''' Keyed by master universal name (NameU). The first stencil to bring a given name supplies the
    ''' nicMaster that all stencils then share.
    ''' </summary>
    Private mastersList As New SortedList(Of String, nicMaster)
    ''' <summary>
    ''' Maps range name to products, appended across masters without a duplicate check, so one
    ''' product can appear more than once.
    ''' </summary>
    Private rangesList As New SortedList(Of String, List(Of nicProduct))
    Private productLinesList As New SortedList(Of String, List(Of nicProduct))
    ''' <summary>
    ''' Maps stencil document name to its product masters, keyed by nicMaster.Name.
    ''' </summary>
    Private stencilsList As New SortedList(Of String, SortedList(Of String, nicMaster))
    Private stencilNameArray As Array = Nothing

    Public Sub New()
        ' Products is a flat list in insertion order with at most one entry per part number,
        ' compared with case-sensitive Equals.
        Me.Products = New Collection(Of nicProduct)
    End Sub

    Public Property Products As Collection(Of nicProduct)

    Public Property ListOfSubProducts As SortedList(Of String, nicProduct)
        Get
            Return subpartsList
        End Get
        Set(ByVal value As SortedList(Of String, nicProduct))
            subpartsList = value
        End Set
    End Property

    Public ReadOnly Property ListOfProducts As SortedList(Of String, nicProduct)
        Get
            Return partsList
        End Get
    End Property

    Public ReadOnly Property ListOfProductLines As SortedList(Of String, List(Of nicProduct))
        Get
            Return productLinesList
        End Get
    End Property

    Public ReadOnly Property ListOfRanges As SortedList(Of String, List(Of nicProduct))
        Get
            Return rangesList
        End Get
    End Property

    Public ReadOnly Property ListOfMasters As SortedList(Of String, nicMaster)
        Get
            Return mastersList
        End Get
    End Property

    Public ReadOnly Property ListOfStencils As SortedList(Of String, SortedList(Of String, nicMaster))
        Get
            Return stencilsList
        End Get
    End Property

    Public ReadOnly Property ListOfPrefixes As SortedList(Of String, SortedList(Of String, nicProduct))
        Get
            Return prefixList
        End Get
    End Property

    ''' <summary>
    ''' Treats each array entry as the name of an already open Visio document. Empty names are
    ''' skipped, and only stencils whose Company property equals a fixed string reach AddProduct.
    ''' </summary>
    Public Sub AddProducts(ByVal stencilNameArrayIn As Array)
        Dim i As Integer
        Dim stencilName As String
        Dim stencil As Document
        Try
            If stencilNameArrayIn Is Nothing Then
                Exit Sub
            End If
            ' UBound with dimension 1 reads a one-dimensional array from index 0. A single
            ' exception, such as a name that is not an open document, ends the whole loop, so the
            ' remaining names are not read.
            For i = 0 To UBound(stencilNameArrayIn, 1)
                stencilName = stencilNameArrayIn(i).ToString()
                If stencilName.Length > 0 Then
                    stencil = Globals.ThisAddIn.Application.Documents(stencilName)
                    If stencil.Company = "Nortavel Cabling Solutions" Then
                        AddProduct(stencil)
                    End If
                End If
            Next
        Catch ex As Exception
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    Public Function ContainsStencil(ByVal stencilName As String) As Boolean
        ' Compares each product's master StencilName with the given name using ordinal,
        ' case-sensitive String.Equals.
        Return Products.Any(Function(p) p.Master.StencilName.Equals(stencilName))
    End Function

    Public Sub AddProduct(ByVal stn As Document)
        Dim mst As Master
        Dim nicMst As nicMaster
        Dim stencilMasters As SortedList(Of String, nicMaster)
        Dim prefixProducts As SortedList(Of String, nicProduct)
        Dim rangeName As String
        Dim rangeProducts As List(Of nicProduct)
        Dim existingRange As List(Of nicProduct)
        Dim existingProductLine As List(Of nicProduct)
        Try
            ' The check goes through Products. A stencil that added no products is not recognised
            ' here, and its masters are walked again on the next call.
            If ContainsStencil(stn.Name) Then
                Exit Sub
            End If
            For Each mst In stn.Masters
                If isnicMaster(mst) Then
                    ' A universal name seen before, even on another stencil, is not rebuilt. The
                    ' stored nicMaster is reused further down and only linked under this stencil,
                    ' and its products are not indexed a second time.
                    If Not mastersList.ContainsKey(mst.NameU) Then
                        nicMst = New nicMaster
                        nicMst.Document = stn
                        nicMst.Master = mst
                        mastersList.Add(mst.NameU, nicMst)
                        For Each prdct As nicProduct In nicMst.Products
                            ' Products without a part number are left out of Products, prefixList
                            ' and partsList.
                            If prdct.PartNumber.Length > 0 Then
                                If Not Products.Any(Function(p) p.PartNumber.Equals(prdct.PartNumber)) Then
                                    Products.Add(prdct)
                                End If
                                If prefixList.ContainsKey(prdct.Prefix) Then
                                    prefixProducts = prefixList(prdct.Prefix)
                                    If Not prefixProducts.ContainsKey(prdct.PartNumber) Then
                                        prefixProducts.Add(prdct.PartNumber, prdct)
                                        prefixList(prdct.Prefix) = prefixProducts
                                    End If
                                Else
                                    prefixProducts = New SortedList(Of String, nicProduct)
                                    prefixProducts.Add(prdct.PartNumber, prdct)
                                    prefixList.Add(prdct.Prefix, prefixProducts)
                                End If
                                ' Part numbers of two characters or fewer, such as "AB", still go
                                ' into Products and prefixList but not into partsList.
                                If Not partsList.ContainsKey(prdct.PartNumber) And prdct.PartNumber.Length > 2 Then
                                    partsList.Add(prdct.PartNumber, prdct)
                                End If
                            End If
                        Next
                        ' Sub-products skip both the prefix index and the empty-part-number
                        ' filter. They join Products, and they join partsList when longer than two
                        ' characters.
                        For Each subPrdct As nicProduct In nicMst.SubProducts
                            If Not Products.Any(Function(p) p.PartNumber.Equals(subPrdct.PartNumber)) Then
                                Products.Add(subPrdct)
                            End If
                            If subPrdct.PartNumber.Length > 2 AndAlso Not partsList.ContainsKey(subPrdct.PartNumber) Then
                                partsList.Add(subPrdct.PartNumber, subPrdct)
                            End If
                        Next
                        For Each rangeEntry As KeyValuePair(Of String, List(Of nicProduct)) In nicMst.Ranges
                            rangeName = rangeEntry.Key
                            rangeProducts = rangeEntry.Value
                            If Not rangesList.ContainsKey(rangeName) Then
                                ' The first master to bring a range name stores a copy of its
                                ' list here; later masters with the same range append to the copy.
                                rangesList.Add(rangeName, New List(Of nicProduct)(rangeProducts))
                            Else
                                ' existingRange is the stored list itself, so the appends land
                                ' directly in rangesList.
                                existingRange = rangesList(rangeName)
                                For Each rangeProduct As nicProduct In rangeProducts
                                    existingRange.Add(rangeProduct)
                                Next
                                rangesList(rangeName) = existingRange
                            End If
                        Next
                        ' Only masters with a non-empty product line are grouped by product line.
                        If Not nicMst Is Nothing And Not productLinesList Is Nothing And nicMst.ProductLine.Length > 0 Then
                            If Not productLinesList.ContainsKey(nicMst.ProductLine) Then
                                ' This stores a copy of the master's Products list, which later
                                ' masters with the same product line append to. No duplicate
                                ' check is made.
                                productLinesList.Add(nicMst.ProductLine, New List(Of nicProduct)(nicMst.Products))
                            Else
                                existingProductLine = productLinesList(nicMst.ProductLine)
                                For Each lineProduct As nicProduct In nicMst.Products
                                    existingProductLine.Add(lineProduct)
                                Next
                                productLinesList(nicMst.ProductLine) = existingProductLine
                            End If
                        End If
                    Else
                        ' Reusing the stored nicMaster keeps a single instance per universal name
                        ' across all stencils.
                        nicMst = mastersList(mst.NameU)
                    End If
                    ' Stencils are keyed by document name and their masters by nicMaster.Name;
                    ' a stencil read again sets its masters again.
                    If Not stencilsList.ContainsKey(stn.Name) Then
                        stencilMasters = New SortedList(Of String, nicMaster)
                        stencilMasters.Add(nicMst.Name, nicMst)
                        stencilsList.Add(stn.Name, stencilMasters)
                    Else
                        stencilMasters = stencilsList(stn.Name)
                        ' Indexer assignment replaces any entry with the same name instead of
                        ' throwing, unlike the Add used for a new stencil.
                        stencilMasters(nicMst.Name) = nicMst
                        stencilsList(stn.Name) = stencilMasters
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception stops the walk partway through the stencil. The indexes keep whatever
            ' was added before it, so a stencil can end up partly indexed.
            Common.LogException(ex)
            Common.DisplayException(Globals.ThisAddIn.Application, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A master counts as a product master only if it has at least one shape and its first shape
    ''' (Shapes is 1-based) has a Prop.ProductLine cell. visExistsAnywhere also accepts a
    ''' cell inherited rather than set locally.
    ''' </summary>
    Private Function isnicMaster(ByVal mst As Master) As Boolean
        Dim result As Boolean = False
        ' An empty master is rejected before Shapes(1) is read, since indexing an empty Visio
        ' Shapes collection raises an error.
        If mst.Shapes.Count = 0 Then
            result = False
        ElseIf mst.Shapes(1).CellExistsU("Prop.ProductLine", VisExistsFlags.visExistsAnywhere) = 0 Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

End Class
