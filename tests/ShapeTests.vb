Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' A Nortavel drawing with its explorer open, the example stencil docked (its products synced) and
''' a new page of its own shown (the first page's tree built). Message boxes shown outside Marker are answered and fail the test.
''' </summary>
Friend NotInheritable Class Bench
    Implements IDisposable

    Public ReadOnly Host As New TestHost()
    Public ReadOnly Doc As Visio.Document
    Public ReadOnly Drawing As nicDrawing
    Public ReadOnly Bar As nicAnchorBar
    Public ReadOnly Stencil As Visio.Document
    Public ReadOnly Page As Visio.Page
    ''' <summary>The answer an InputBox offered in the last Marker.</summary>
    Public Offered As String
    Private _quiet As DialogAnswerer
    Private ReadOnly _unexpected As New List(Of String)

    Public Sub New()
        Doc = StartTests.NewDrawing(Host, True)
        _quiet = New DialogAnswerer()
        Drawing = Host.AddIn.AppEventSink.GetDrawing(Doc)
        Bar = Drawing.AnchorBar()
        ' The panel's first product sync runs on opening; the docked stencil's one follows it.
        TestHost.Pump(Function() Bar.tvwSelector.Nodes.Count > 0)
        Stencil = Host.App.Documents.OpenEx(TestHost.DataFile("Nortavel.vss"), CShort(Visio.VisOpenSaveArgs.visOpenRO + Visio.VisOpenSaveArgs.visOpenDocked))
        TestHost.Pump(Function() Bar.tvwSelector.Nodes.Count > 0 AndAlso Bar.tvwSelector.Nodes(0).Nodes.Count > 0)
        ' And the explorer's first tree, with the first page's node.
        TestHost.Pump(Function() Bar.tvwExplorer.Nodes.Count > 0 AndAlso Bar.tvwExplorer.Nodes(0).Nodes.Count > 0)
        Page = Doc.Pages.Add()
        Window.Page = Page
    End Sub

    Public ReadOnly Property Window() As Visio.Window
        Get
            Return Host.App.ActiveWindow
        End Get
    End Property

    Public Function Drop(ByVal master As String, Optional ByVal x As Double = 8, Optional ByVal y As Double = 1) As Visio.Shape
        Return Page.Drop(Stencil.Masters(master), x, y)
    End Function

    ''' <summary>Drops a master and glues its first connection point to point n (1-based) of parent.</summary>
    Public Function Glued(ByVal master As String, ByVal parent As Visio.Shape, ByVal n As Integer) As Visio.Shape
        Dim shape = Drop(master)
        shape.Cells("Connections.X1").GlueTo(parent.Cells("Connections.X" & n))
        Return shape
    End Function

    Public Sub [Select](ParamArray ByVal shapes As Visio.Shape())
        Window.DeselectAll()
        For Each s In shapes
            Window.Select(s, CShort(Visio.VisSelectArgs.visSelect))
        Next
    End Sub

    ''' <summary>The explorer node of a shape, or Nothing.</summary>
    Public Function Node(ByVal shape As Visio.Shape) As TreeNode
        Return Bar.tvwExplorer.Nodes.Find(shape.UniqueID(0), True).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Queues the NortavelIC marker a shape's action queues ("/doc /page /shape" as Visio adds them)
    ''' and answers its dialogs: an InputBox gets reply typed in (its offer is kept in Offered).
    ''' Returns the dialogs shown.
    ''' </summary>
    Public Function Marker(ByVal cmd As Integer, ByVal shape As Visio.Shape, Optional ByVal reply As String = Nothing, Optional ByVal answer As DialogResult = DialogResult.OK,
                           Optional ByVal args As String = Nothing, Optional ByVal prepare As Action(Of Form) = Nothing) As List(Of String)
        Dim context = "/solution=NortavelIC /cmd=" & cmd & " /doc=" & Doc.Index & " /page=" & shape.ContainingPage.Index & " /shape=" & shape.NameID
        If args IsNot Nothing Then context &= " /args=" & args
        Offered = Nothing
        _unexpected.AddRange(_quiet.Shown)
        _quiet.Dispose()
        Using dialogs As New DialogAnswerer(answer, Sub(f)
                                                        Dim box = f.Controls.OfType(Of TextBox)().FirstOrDefault()
                                                        If box IsNot Nothing Then Offered = box.Text
                                                        If box IsNot Nothing AndAlso reply IsNot Nothing Then box.Text = reply
                                                        If prepare IsNot Nothing Then prepare(f)
                                                    End Sub)
            Host.App.QueueMarkerEvent(context)
            _quiet = New DialogAnswerer()
            Return dialogs.Shown
        End Using
    End Function

    ''' <summary>The rows (0-based) of parent's points that shapes are glued to, with the glued shapes.</summary>
    Public Shared Function GluedRows(ByVal parent As Visio.Shape) As Dictionary(Of Integer, Visio.Shape)
        Return parent.FromConnects.Cast(Of Visio.Connect)().ToDictionary(Function(c) CInt(c.ToCell.Row), Function(c) c.FromSheet)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
        _unexpected.AddRange(_quiet.Shown)
        _quiet.Dispose()
        Assert.Empty(_unexpected)
    End Sub
End Class

''' <summary>The NortavelIC marker commands a shape's actions queue on a drawing.</summary>
Public Class ShapeTests

    <Fact>
    Public Sub AddMoreGluesCopiesOnTheNextFreePointsAsOneUndoStep()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim panel = b.Glued("Patch Panel", cabinet, 1)
            b.Select(panel)
            Dim shown = b.Marker(41, panel, "2")
            Assert.StartsWith("Patch Panel Repeater: How many more (1 items) :1 * 24 port Cat6A patch panel", shown.Single())
            Assert.Equal("5", b.Offered) ' rows 1-5; the right rail's row 6 lies level with the panel
            Dim rows = Bench.GluedRows(cabinet)
            Assert.Equal({0, 1, 2}, rows.Keys.OrderBy(Function(r) r))
            Assert.Equal({"1", "2", "3"}, rows.Values.Select(Function(s) s.Cells("Prop.Position").ResultStr("")).OrderBy(Function(p) p))
            Assert.All(rows.Values, Sub(s) Assert.Same(b.Node(cabinet), b.Node(s).Parent))

            b.Host.App.Undo()
            Assert.Equal(3, b.Page.Shapes.Count) ' the border, the cabinet and the panel
            Assert.Same(panel, Bench.GluedRows(cabinet).Values.Single())
            ' The undone copies have left the window's selection too.
            Assert.Equal(0, b.Window.Selection.Count)
        End Using
    End Sub

    ''' <summary>getConnectionSteps' count: free points of the start point's type up to an occupied or invalid one.</summary>
    <Fact>
    Public Sub AddMoreOffersThePointsUpToATakenOrInvalidOne()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim loose = b.Drop("Patch Panel")
            b.Select(loose)
            Assert.Equal("Snap-In Repeater: Sorry, you must have already glued this Patch Panel to a suitable shape!", b.Marker(41, loose).Single())

            ' Left rail rows 0-5 and right rail rows 6-11 pair up at the same heights. Above row 0 the
            ' panel at row 3 ends the run.
            Dim panel = b.Glued("Patch Panel", cabinet, 1)
            b.Glued("Patch Panel", cabinet, 4)
            b.Select(panel)
            b.Marker(41, panel, answer:=DialogResult.Cancel)
            Assert.Equal("2", b.Offered)

            ' The last point has no point beyond it to compare with.
            Dim top = b.Glued("Patch Panel", cabinet, 12)
            b.Select(top)
            Assert.Equal("MineRo: Sorry, but there are no free ports at the end of this item.", b.Marker(41, top).Single())
            Assert.Equal(3, Bench.GluedRows(cabinet).Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddMoreGluesCordCopiesAcrossTheRails()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim cord = b.Drop("Patch Cord")
            cord.Cells("BeginX").GlueTo(cabinet.Cells("Connections.X1"))
            cord.Cells("EndX").GlueTo(cabinet.Cells("Connections.X7"))
            b.Select(cord)
            b.Marker(41, cord, "2")
            Assert.Equal("5", b.Offered) ' the right rail's points are not on the cord's line
            Dim copies = cabinet.FromConnects.Cast(Of Visio.Connect)().Where(Function(c) c.FromSheet IsNot cord).ToLookup(Function(c) c.FromSheet)
            Assert.Equal(2, copies.Count)
            For Each copy In copies
                Dim begin = copy.Single(Function(c) c.FromPart = 9).ToCell.Row
                Assert.Equal(begin + 6, copy.Single(Function(c) c.FromPart = 12).ToCell.Row)
                Assert.Equal(Format(begin + 1, "00"), copy.Key.Cells("Prop.UPosition").ResultStr(""))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MoveShapeGluesTheSelectionThatManyStepsAlong()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim first = b.Glued("Patch Panel", cabinet, 1)
            Dim second = b.Glued("Patch Panel", cabinet, 2)
            b.Select(first, second)
            Dim shown = b.Marker(31, first)
            Assert.Equal("Patch Panel Mover: How many positions do you want to move (2 items) :2 * 24 port Cat6A patch panel ?", shown.Single())
            ' One step is the distance to the next point on the cabinet's line of points: up the same rail.
            Dim rows = Bench.GluedRows(cabinet)
            Assert.Same(first, rows(1))
            Assert.Same(second, rows(2))
            Assert.Equal("2", first.Cells("Prop.Position").ResultStr(""))
            Assert.Equal("3", second.Cells("Prop.Position").ResultStr(""))
            ' Inside the cabinet, not hanging off its other rail.
            Dim right = cabinet.Cells("PinX").ResultIU + cabinet.Cells("Width").ResultIU / 2
            Assert.All({first, second}, Sub(s) Assert.True(s.Cells("PinX").ResultIU + s.Cells("Width").ResultIU / 2 <= right))
            Assert.Equal(2, b.Window.Selection.Count)
        End Using
    End Sub

    ''' <summary>The vendor's shapes (Prop.Manufacturer "Nortavel") compare a point with the next one; a frame lies flat.</summary>
    <Fact>
    Public Sub AddMoreFromARailsSecondLastPointAndMovingOnTheFrameReachTheNextPoint()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            Dim panel = b.Glued("Patch Panel", cabinet, 5)
            b.Select(panel)
            b.Marker(41, panel, "1")
            Assert.Equal({4, 5}, Bench.GluedRows(cabinet).Keys.OrderBy(Function(r) r))

            Dim frame = b.Drop("Voice Frame", 7, 4)
            Dim voice = b.Glued("Voice Module", frame, 1)
            b.Select(voice)
            b.Marker(31, voice, "1")
            Assert.Same(voice, Bench.GluedRows(frame)(1))
        End Using
    End Sub

    <Fact>
    Public Sub AddProductsDropsTheChosenProductOnFreePoints()
        Using b As New Bench()
            Dim cabinet = b.Drop("Cabinet", 3, 4)
            b.Glued("Patch Panel", cabinet, 3)
            Dim listed As String = Nothing, most As Decimal
            Dim shown = b.Marker(45, cabinet, args:="m:Patch Panel;p:FO-1U-12",
                                 prepare:=Sub(f)
                                              Dim chooser = DirectCast(f, SelectProduct)
                                              listed = String.Join(",", chooser.lsvResults.Items.Cast(Of ListViewItem)().Select(Function(i) i.Name).OrderBy(Function(n) n))
                                              most = chooser.NumericUpDown1.Maximum
                                              chooser.lsvResults.Items("CP-48-6A").Selected = True
                                              chooser.NumericUpDown1.Value = 2
                                          End Sub)
            Assert.StartsWith("Select", shown.Single())
            Assert.Equal("CP-24-6A,CP-48-6A,FO-1U-12", listed)
            Assert.Equal(9D, most)
            Dim rows = Bench.GluedRows(cabinet)
            Assert.Equal({2, 3, 4}, rows.Keys.OrderBy(Function(r) r))
            Assert.Equal("CP-48-6A", rows(3).Cells("Prop.PartNumber").ResultStr(""))
            Assert.Equal("CP-48-6A", rows(4).Cells("Prop.PartNumber").ResultStr(""))

            ' Points nearer in X than 90% of the product's width (1.2 in) to the last one are passed
            ' over; voice modules turn to the frame.
            Dim frame = b.Drop("Voice Frame", 7, 4)
            b.Marker(45, frame, args:="m:Voice Module")
            rows = Bench.GluedRows(frame)
            Assert.Equal({0, 2}, rows.Keys.OrderBy(Function(r) r))
            Assert.Equal("3", rows(2).Cells("Prop.Position").ResultStr(""))
            Assert.Equal("-90 deg", rows(2).Cells("Angle").FormulaU)
        End Using
    End Sub

    <Fact>
    Public Sub ShowConnectionsSelectsTheGluedShapesAndCountryFollowsTheDefault()
        Dim saved = Global.MineRo.MySettings.Default.DefaultCountry
        Try
            Using b As New Bench()
                Dim cabinet = b.Drop("Cabinet", 3, 4)
                Dim panel = b.Glued("Patch Panel", cabinet, 1)
                Dim cord = b.Drop("Patch Cord")
                cord.Cells("BeginX").GlueTo(cabinet.Cells("Connections.X2"))
                b.Drop("Patch Panel")
                b.Select(cabinet)
                b.Marker(21, cabinet)
                Assert.Equal({cord.Name, panel.Name}, b.Window.Selection.Cast(Of Visio.Shape)().Select(Function(s) s.Name).OrderBy(Function(n) n))

                Global.MineRo.MySettings.Default.DefaultCountry = "FR"
                b.Marker(61, cabinet)
                Assert.Equal("FR", b.Doc.DocumentSheet.Cells("User.Country").ResultStr(""))
            End Using
        Finally
            Global.MineRo.MySettings.Default.DefaultCountry = saved
            Global.MineRo.MySettings.Default.Save()
        End Try
    End Sub

    ''' <summary>Ranges nest; an End without a Begin is ignored. A new page shows whether events are handled.</summary>
    <Fact>
    Public Sub ExclusionRangesNestAndIgnoreAnExtraEnd()
        Using b As New Bench()
            Dim range = Sub(cmd As Integer) b.Host.App.QueueMarkerEvent("/solution=NortavelIC /cmd=" & cmd & " /doc=" & b.Doc.ID)
            Dim bordered = Function() b.Doc.Pages.Add().Shapes.Count = 1
            range(5) : range(5) : range(6)
            Assert.False(bordered())
            range(6)
            Assert.True(bordered())
            range(6) : range(5)
            Assert.False(bordered())
        End Using
    End Sub

End Class
