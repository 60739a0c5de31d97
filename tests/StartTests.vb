Imports System.Globalization
Imports System.Threading
Imports Microsoft.Office.Core
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>Start-up and shut-down, the ribbon's routes, the explorer button, the document markers.</summary>
Public Class StartTests

    ''' <summary>
    ''' The code the tests look for on the application's event list, built by adding the two Visio
    ''' event codes: startup registers exactly one event with it, and after the last drawing closes
    ''' it is the only event left.
    ''' </summary>
    Private Const MarkerCode As Short = Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtMarker

    ''' <summary>A drawing made from the example template; its marker asks the explorer question, answered so.</summary>
    Friend Shared Function NewDrawing(ByVal host As TestHost, ByVal openExplorer As Boolean) As Visio.Document
        ' The answerer is in place before Documents.Add, so the explorer question raised while the
        ' drawing is created is answered Yes or No at once instead of blocking the test.
        Using New DialogAnswerer(If(openExplorer, DialogResult.Yes, DialogResult.No))
            Return host.App.Documents.Add(TestHost.DataFile("Nortavel.vst"))
        End Using
    End Function

    <Fact>
    Public Sub StartupAttachesTheSinkInFrenchAndShutdownUndoesIt()
        ' Taken before the host starts: starting in language 1036 switches the thread to French,
        ' and shutdown must put the culture back to this LCID.
        Dim before = Thread.CurrentThread.CurrentCulture.LCID
        Dim host As New TestHost(language:=1036)
        Assert.Equal("fr", Thread.CurrentThread.CurrentUICulture.Name)
        Assert.NotNull(host.AddIn.AppEventSink)
        ' Startup must add exactly one marker event to the application, neither none nor a
        ' duplicate.
        Assert.Single(host.App.EventList.Cast(Of Visio.Event)(), Function(e) e.EventCode = MarkerCode)
        ' Dispose lets pending work finish, answering any dialog it shows, then unloads the
        ' add-in, which must drop the sink and empty the application's event list.
        host.Dispose()
        Assert.Equal(before, Thread.CurrentThread.CurrentCulture.LCID)
        Assert.Null(host.AddIn.AppEventSink)
        Assert.Empty(host.App.EventList.Cast(Of Visio.Event)())
    End Sub

    <Fact>
    Public Sub VisioBelowElevenIsRefused()
        ' The answerer is created before the host, so the refusal box shown while loading with
        ' version "10.0" is recorded and closed; the add-in then attaches no sink and adds no
        ' events.
        Using answers As New DialogAnswerer(), host As New TestHost(version:="10.0")
            Assert.Null(host.AddIn.AppEventSink)
            Assert.Equal(0, host.App.EventList.Count)
            Assert.Contains(answers.Shown, Function(s) s.StartsWith("MineRo: MineRo requires"))
        End Using
    End Sub

    <Fact>
    Public Sub RibbonButtonsRouteToTheirActions()
        Using host As New TestHost()
            Dim ribbon As New RibbonHost(host.Loader.Ribbon)
            ' Each dialog a click opens is closed with Cancel, so Shown holds one text per click
            ' in click order, lining up with the ID list.
            Using answers As New DialogAnswerer(DialogResult.Cancel)
                For Each id In {"buttonOpenNCSWindow", "buttonOpenNCSSettings", "buttonOpenNCSAbout", "buttonReport1", "buttonReport2"}
                    ribbon.Button(id).Click()
                Next
                ' With no drawing open, the explorer and both report buttons show a Nortavel-only
                ' message, while settings and about open their own dialogs.
                Assert.Equal(5, answers.Shown.Count)
                Assert.StartsWith("MineRo Explorer: This window is for use with Nortavel", answers.Shown(0))
                Assert.StartsWith("MineRo Settings", answers.Shown(1))
                Assert.StartsWith("About MineRo", answers.Shown(2))
                Assert.StartsWith("MineRo Explorer: This report is for use with Nortavel", answers.Shown(3))
                Assert.StartsWith("MineRo Explorer: This report is for use with Nortavel", answers.Shown(4))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExplorerButtonTogglesThePanelOfANortavelDrawingOnly()
        Using host As New TestHost()
            Dim ribbon As New RibbonHost(host.Loader.Ribbon)
            NewDrawing(host, True)
            ' Single also fails if answering Yes made more than one panel window with this
            ' caption.
            Dim panel = host.App.ActiveWindow.Windows.Cast(Of Visio.Window)().Single(Function(w) w.Caption = "MineRo Explorer")
            Assert.True(panel.Visible)
            ' Each click flips the visibility of the same panel window rather than creating
            ' another one.
            ribbon.Button("buttonOpenNCSWindow").Click()
            Assert.False(panel.Visible)
            ribbon.Button("buttonOpenNCSWindow").Click()
            Assert.True(panel.Visible)

            ' A blank document becomes active, so the next click must refuse it with the
            ' Nortavel-only message instead of toggling the panel.
            host.App.Documents.Add("")
            Using answers As New DialogAnswerer()
                ribbon.Button("buttonOpenNCSWindow").Click()
                Assert.Contains(answers.Shown, Function(s) s.Contains("for use with Nortavel Visio Template based drawings only"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DocumentCreatedMarkerMakesTheDrawingAndClosingTheLastOneUnadvises()
        ' The default country is a saved setting shared by all tests, so it is restored and saved
        ' in Finally even when an assertion fails.
        Dim saved = Global.MineRo.MySettings.Default.DefaultCountry
        Try
            Using host As New TestHost()
                ' Set before the template document is added, because the drawing's User.Country
                ' cell is expected to take this value at creation.
                Global.MineRo.MySettings.Default.DefaultCountry = "DE"
                Dim doc As Visio.Document
                ' Answering No keeps the explorer closed, which is why AnchorBar is Nothing below
                ' while the drawing still exists.
                Using answers As New DialogAnswerer(DialogResult.No)
                    doc = host.App.Documents.Add(TestHost.DataFile("Nortavel.vst"))
                    Assert.Contains(answers.Shown, Function(s) s.Contains("Do you want to open the MineRo Explorer window?"))
                End Using
                Dim drawing = host.AddIn.AppEventSink.GetDrawing(doc)
                Assert.NotNull(drawing)
                Assert.Null(drawing.AnchorBar())
                Assert.Equal("DE", doc.DocumentSheet.Cells("User.Country").ResultStr(""))
                ' Becoming a drawing adds an event with this code to the document and further
                ' events to the application beyond the marker.
                Assert.Contains(doc.EventList.Cast(Of Visio.Event)(), Function(e) e.EventCode = -32704)
                Assert.True(host.App.EventList.Count > 1)

                ' Closing the only drawing must remove it from the sink and leave the marker as
                ' the single application event.
                doc.Close()
                Assert.Null(host.AddIn.AppEventSink.GetDrawing(doc))
                Assert.Equal(MarkerCode, host.App.EventList.Cast(Of Visio.Event)().Single().EventCode)
            End Using
        Finally
            Global.MineRo.MySettings.Default.DefaultCountry = saved
            Global.MineRo.MySettings.Default.Save()
        End Try
    End Sub

    ''' <summary>Markers name the document by its index, which differs from its ID once a drawing has closed.</summary>
    <Fact>
    Public Sub MarkersReachTemplateDrawingsAfterAnotherClosedAndWhenReopened()
        Using host As New TestHost()
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "MineRoReopened.vsd")
            Dim doc = NewDrawing(host, False)
            ' Closing this drawing makes the next one's index differ from its ID, the case the
            ' marker must handle.
            doc.SaveAs(file)
            doc.Close()
            Using answers As New DialogAnswerer(DialogResult.No)
                doc = host.App.Documents.Add(TestHost.DataFile("Nortavel.vst"))
                Assert.Contains(answers.Shown, Function(s) s.Contains("Do you want to open the MineRo Explorer window?"))
            End Using
            Dim stencil = host.OpenStencil()
            Dim cabinet = doc.Pages(1).Drop(stencil.Masters("Cabinet"), 3, 4)
            Dim panel = doc.Pages(1).Drop(stencil.Masters("Patch Panel"), 8, 1)
            panel.Cells("Connections.X1").GlueTo(cabinet.Cells("Connections.X1"))
            host.App.ActiveWindow.Select(panel, Visio.VisSelectArgs.visSelect)
            ' The command's dialog gets "1" typed into its only text box before it is closed with
            ' OK.
            Using New DialogAnswerer(prepare:=Sub(f) f.Controls.OfType(Of TextBox)().Single().Text = "1")
                ' The marker names the document by Index and the shape by NameID; if the document
                ' were looked up by ID here, the command would miss this drawing.
                host.App.QueueMarkerEvent("/solution=NortavelIC /cmd=41 /doc=" & doc.Index & " /page=1 /shape=" & panel.NameID)
            End Using
            ' The glue above made one connect, so the second one comes from the marker command.
            Assert.Equal(2, cabinet.FromConnects.Count)

            Using New DialogAnswerer(DialogResult.No)
                ' Reopening the drawing saved before the close must register it with the sink
                ' again.
                doc = host.App.Documents.OpenEx(file, 0)
            End Using
            Assert.NotNull(host.AddIn.AppEventSink.GetDrawing(doc))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureMarkerMakesTheDrawingReopenWithTheDocument()
        Using host As New TestHost()
            ' A blank document, not from the template, so only the configure marker can make it a
            ' drawing.
            Dim doc = host.App.Documents.Add("")
            Using New DialogAnswerer(DialogResult.No)
                host.App.QueueMarkerEvent("/solution=NortavelIC /cmd=101 /doc=" & doc.Index)
            End Using
            Assert.NotNull(host.AddIn.AppEventSink.GetDrawing(doc))
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "MineRoConfigured.vsd")
            doc.SaveAs(file)
            ' After saving and closing, reopening must find the drawing again, so the
            ' configuration is kept in the document file.
            doc.Close()
            Using New DialogAnswerer(DialogResult.No)
                doc = host.App.Documents.OpenEx(file, 0)
            End Using
            Assert.NotNull(host.AddIn.AppEventSink.GetDrawing(doc))
        End Using
    End Sub

End Class
