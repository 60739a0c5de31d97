' Stand-in for Visio's file formats (Microsoft.Office.Interop.Visio): the stand-in reads and writes
' its own plain XML format for drawings, stencils and templates:
'   <VisioDocument Type="drawing|stencil|template" Title="" Company="">
'     <Sheet><Cell N="User.Country" F="=&quot;UK&quot;"/></Sheet>        the document sheet
'     <Event Code="1" Target="QueueMarkerEvent" Args="/solution=..."/>  persistent events
'     <Master Name="..."><Shape OneD="0" Text=""><Cell N="PinX" F="1"/>...<Shape/></Shape></Master>
'     <Page Name="Page-1" Type="1"><Sheet/><Shape Master="..." Name="" UniqueID="">...</Shape></Page>
'   </VisioDocument>
' Cells are named by their universal names ("Prop.PartNumber.Format", "Connections.X2",
' "Connections.SlotLeft.X"); rows are made in the order the cells first name them.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace Microsoft.Office.Interop.Visio

    Friend NotInheritable Class VisioFile
        Private Sub New()
        End Sub

        Private Shared ReadOnly TypeNames As String() = {"", "drawing", "stencil", "template"}

        Friend Shared Function Load(ByVal app As Application, ByVal path As String) As Document
            Dim root As XElement
            Try
                root = XDocument.Load(path).Root
            Catch ex As System.Xml.XmlException
                Throw New COMException("The file is not a document of the stand-in's format: " & ex.Message, &H86DB03E9)
            End Try
            If root.Name.LocalName <> "VisioDocument" Then Throw New COMException("The file is not a document of the stand-in's format.", &H86DB03E9)
            Dim type = CShort(Math.Max(1, Array.IndexOf(TypeNames, If(CStr(root.Attribute("Type")), "drawing"))))
            Dim doc As New Document(app, System.IO.Path.GetFileName(path), System.IO.Path.GetDirectoryName(path), type)
            doc.Title = If(CStr(root.Attribute("Title")), "")
            doc.Company = If(CStr(root.Attribute("Company")), "")
            ReadCells(root.Element("Sheet"), doc.DocumentSheet)
            For Each e In root.Elements("Event")
                doc.EventList.Add(Short.Parse(CStr(e.Attribute("Code")), CultureInfo.InvariantCulture), 1, CStr(e.Attribute("Target")), If(CStr(e.Attribute("Args")), ""))
            Next
            For Each m In root.Elements("Master")
                Dim master = doc.Masters.NewMaster(CStr(m.Attribute("Name")))
                For Each s In m.Elements("Shape")
                    ReadMasterShape(s, master, Nothing)
                Next
            Next
            For Each p In root.Elements("Page")
                Dim page = doc.Pages.NewPage(CStr(p.Attribute("Name")))
                If p.Attribute("Type") IsNot Nothing Then page._pageType = Short.Parse(CStr(p.Attribute("Type")), CultureInfo.InvariantCulture)
                ReadCells(p.Element("Sheet"), page.PageSheet)
                For Each s In p.Elements("Shape")
                    page._shapes.Add(ReadPageShape(s, page, Nothing))
                Next
            Next
            Return doc
        End Function

        Private Shared Sub ReadCells(ByVal element As XElement, ByVal sheet As IVShape)
            If element Is Nothing Then Return
            For Each c In element.Elements("Cell")
                sheet.EnsureCell(CStr(c.Attribute("N"))).LoadFormula(CStr(c.Attribute("F")))
            Next
        End Sub

        Private Shared Sub ReadShapeAttributes(ByVal e As XElement, ByVal shape As Shape)
            If e.Attribute("Name") IsNot Nothing Then shape._name = CStr(e.Attribute("Name"))
            shape._text = If(CStr(e.Attribute("Text")), shape._text)
            If e.Attribute("OneD") IsNot Nothing Then shape._oneD = CStr(e.Attribute("OneD")) = "1"
            If e.Attribute("UniqueID") IsNot Nothing Then shape._guid = CStr(e.Attribute("UniqueID"))
            ReadCells(e, shape)
        End Sub

        Private Shared Sub ReadMasterShape(ByVal e As XElement, ByVal master As Master, ByVal parent As Shape)
            Dim shape = master.NewShape(parent)
            ReadShapeAttributes(e, shape)
            For Each child In e.Elements("Shape")
                ReadMasterShape(child, master, shape)
            Next
        End Sub

        Private Shared Function ReadPageShape(ByVal e As XElement, ByVal page As Page, ByVal parent As Shape) As Shape
            Dim shape As Shape
            Dim masterName = CStr(e.Attribute("Master"))
            If masterName IsNot Nothing Then
                Dim master = page.Document.Masters.ItemU(masterName)
                ' The master's shapes are copied afresh on each load, and WriteShape keeps none of
                ' an instance's sub-shapes, so changes made to an instance's sub-shapes on the
                ' page don't survive a save and load in this stub. Visio, unlike this stub, keeps
                ' an instance's local sub-shape changes in the file.
                shape = page.CopyShape(master.MasterShape, parent)
                shape._master = master
                shape._name = masterName
            Else
                ' No shape ID is read from or written to the file, so on load each shape here
                ' takes whatever page.NextShapeId gives, in file order. Visio stores each shape's
                ' ID in the file, so Sheet.n! references there keep naming the same shape across
                ' saves.
                shape = New Shape() With {._app = page.Application, ._document = page.Document, ._page = page, ._parentShape = parent, ._id = page.NextShapeId()}
                shape._name = shape.NameID
            End If
            ReadShapeAttributes(e, shape)
            For Each child In e.Elements("Shape")
                shape._subShapes.Add(ReadPageShape(child, page, shape))
            Next
            Return shape
        End Function

        ''' <summary>Writes the document in the same format (glue is not kept).</summary>
        Friend Shared Sub Save(ByVal doc As Document, ByVal path As String)
            Dim root As New XElement("VisioDocument",
                New XAttribute("Type", TypeNames(Math.Max(1, Math.Min(3, CInt(doc.Type))))),
                New XAttribute("Title", doc.Title), New XAttribute("Company", doc.Company),
                WriteCells("Sheet", doc.DocumentSheet))
            For Each e In doc.EventList.List.Where(Function(x) x.Sink Is Nothing)
                root.Add(New XElement("Event", New XAttribute("Code", e.EventCode), New XAttribute("Target", e.Target), New XAttribute("Args", e.TargetArgs)))
            Next
            For Each m In doc.Masters.List
                root.Add(New XElement("Master", New XAttribute("Name", m.NameU), m._shapes.Select(Function(s) WriteShape(s, False))))
            Next
            For Each p In doc.Pages.List
                root.Add(New XElement("Page", New XAttribute("Name", p.Name), New XAttribute("Type", p.Type), WriteCells("Sheet", p.PageSheet),
                                      p._shapes.Select(Function(s) WriteShape(s, True))))
            Next
            root.Save(path)
        End Sub

        Private Shared Function WriteCells(ByVal name As String, ByVal sheet As IVShape) As XElement
            Dim e As New XElement(name)
            AddCells(e, sheet)
            Return e
        End Function

        Private Shared Sub AddCells(ByVal e As XElement, ByVal sheet As IVShape)
            For Each section In sheet._sections
                For Each row In section.Value.Rows
                    For Each c In row.Cells.Values
                        e.Add(New XElement("Cell", New XAttribute("N", c.Name), New XAttribute("F", c.FormulaU)))
                    Next
                Next
            Next
            For Each c In sheet.MiscCells()
                e.Add(New XElement("Cell", New XAttribute("N", c.Name), New XAttribute("F", c.FormulaU)))
            Next
        End Sub

        Private Shared Function WriteShape(ByVal shape As Shape, ByVal onPage As Boolean) As XElement
            Dim e As New XElement("Shape", New XAttribute("Name", shape.Name), New XAttribute("OneD", If(shape._oneD, "1", "0")), New XAttribute("Text", shape.Text))
            If onPage AndAlso shape._master IsNot Nothing AndAlso shape._parentShape Is Nothing Then
                ' A page shape is written whole, so only the master's sub-shapes would repeat: keep none.
                e.Add(New XAttribute("Master", shape._master.NameU))
            End If
            If shape._guid.Length > 0 Then e.Add(New XAttribute("UniqueID", shape._guid))
            AddCells(e, shape)
            If Not (onPage AndAlso shape._master IsNot Nothing AndAlso shape._parentShape Is Nothing) Then
                For Each child In shape._subShapes
                    e.Add(WriteShape(child, onPage))
                Next
            End If
            Return e
        End Function
    End Class

End Namespace
