' Stand-in for Visio's main window (Microsoft.Office.Interop.Visio): a plain WinForms host window
' for the stand-in application. It shows the add-in's ribbon buttons (played by RibbonHost), the
' active page's shapes as outlines, and the anchor-bar windows that Windows.Add creates, docked on
' the right; a master dragged onto the page (from the add-in's panel) is dropped there. It is no
' renderer: it draws outlines and names only.
Imports System.Drawing
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Visio

    Public Class HostWindow
        Inherits Form
        Implements IVisEventProc

        Private ReadOnly _app As Application
        Private ReadOnly _ribbonBar As New ToolStrip() With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden}
        Private ReadOnly _dock As New Panel() With {.Dock = DockStyle.Right, .Width = 380, .Visible = False}
        Private ReadOnly _page As New DrawingView() With {.Dock = DockStyle.Fill}
        Private ReadOnly _frames As New Dictionary(Of Window, Panel)
        Private ReadOnly _ribbon As RibbonHost

        Public Sub New(ByVal app As Application, Optional ByVal ribbon As IRibbonExtensibility = Nothing)
            _app = app
            _page.App = app
            Text = "Visio (stand-in)"
            Size = New Size(1200, 800)
            Controls.Add(_page)
            Controls.Add(New Splitter() With {.Dock = DockStyle.Right})
            Controls.Add(_dock)
            Controls.Add(_ribbonBar)
            For Each code In {VisEventCodes.visEvtAdd + VisEventCodes.visEvtWindow, VisEventCodes.visEvtDel + VisEventCodes.visEvtWindow,
                              VisEventCodes.visEvtApp + VisEventCodes.visEvtWinActivate, VisEventCodes.visEvtCodeWinPageTurn,
                              VisEventCodes.visEvtApp + VisEventCodes.visEvtNonePending}
                app.EventList.AddAdvise(Application.AsShort(code), Me, "", "")
            Next
            If ribbon IsNot Nothing Then
                _ribbon = New RibbonHost(ribbon)
                BuildRibbon()
            End If
        End Sub

        Private Sub BuildRibbon()
            _ribbonBar.Items.Clear()
            For Each b In _ribbon.Buttons
                Dim button = b
                Dim item As New ToolStripButton(b.Label) With {.ToolTipText = b.Supertip, .Enabled = b.Enabled, .Visible = b.Visible, .Name = b.Id}
                AddHandler item.Click, Sub() button.Click()
                _ribbonBar.Items.Add(item)
            Next
        End Sub

        ''' <summary>Follows the windows: anchor bars are docked on the right; the page is redrawn.</summary>
        Public Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object Implements IVisEventProc.VisEventProc
            Dim w = TryCast(pSubjectObj, Window)
            If nEventCode = Application.AsShort(VisEventCodes.visEvtAdd + VisEventCodes.visEvtWindow) AndAlso w IsNot Nothing AndAlso w.Type = VisWinTypes.visAnchorBarAddon Then
                DockWindow(w)
            ElseIf nEventCode = VisEventCodes.visEvtDel + VisEventCodes.visEvtWindow AndAlso w IsNot Nothing Then
                For Each child In w.Windows.List.Append(w).Where(Function(x) _frames.ContainsKey(x)).ToList()
                    _dock.Controls.Remove(_frames(child))
                    _frames.Remove(child)
                Next
                UpdateDock()
            End If
            _page.Invalidate()
            Return Nothing
        End Function

        Private Sub DockWindow(ByVal w As Window)
            Dim frame As New Panel() With {.Dock = DockStyle.Fill, .Visible = w.Visible}
            Dim client = w.Client
            client.Dock = DockStyle.Fill
            frame.Controls.Add(client)
            frame.Controls.Add(New Label() With {.Text = w.Caption, .Dock = DockStyle.Top, .Height = 22, .BackColor = SystemColors.ActiveCaption, .ForeColor = SystemColors.ActiveCaptionText})
            _frames(w) = frame
            _dock.Controls.Add(frame)
            AddHandler w.VisibleChanged, Sub()
                                             frame.Visible = w.Visible
                                             UpdateDock()
                                         End Sub
            UpdateDock()
        End Sub

        Private Sub UpdateDock()
            _dock.Visible = _frames.Keys.Any(Function(w) w.Visible)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            _app.Quit()
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    ''' <summary>
    ''' The active page: shape outlines and names; a click selects a shape in the active window. It
    ''' takes a master dragged onto it as Visio's drawing window does: Page.Drop at the drop point,
    ''' and the new shape selected.
    ''' </summary>
    Friend Class DrawingView
        Inherits Panel

        Public App As Application

        Public Sub New()
            DoubleBuffered = True
            BackColor = System.Drawing.Color.White
            AllowDrop = True
        End Sub

        ''' <summary>
        ''' The scale is fixed at 72 pixels per inch, with the page origin 20 pixels in from the
        ''' client area's bottom-left corner, so this view neither zooms nor scrolls, unlike Visio's
        ''' drawing window. ToScreen, OnMouseDown and OnDragDrop all use this same mapping and flip
        ''' y, because page y grows upward. For example, with a client height of 600, a point at x 2
        ''' in, y 1 in is drawn at pixel (164, 508).
        ''' </summary>
        Private Function PixelsPerInch() As Double
            Return 72
        End Function

        Private Function ToScreen(ByVal x As Double, ByVal y As Double) As PointF
            Return New PointF(CSng(20 + x * PixelsPerInch()), CSng(ClientSize.Height - 20 - y * PixelsPerInch()))
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim page = If(App Is Nothing, Nothing, App.ActivePage)
            If page Is Nothing Then Return
            Dim selected = App.ActiveWindow.Selection.Cast(Of Shape)().ToList()
            e.Graphics.DrawString(page.Document.Name & " - " & page.Name, Font, Brushes.Gray, 4, 4)
            For Each s In page._shapes
                Dim corners = s.Corners()
                Dim pen = If(selected.Contains(s), Pens.Blue, Pens.Black)
                If s._oneD Then
                    e.Graphics.DrawLine(pen, ToScreen(corners(0).Key, corners(0).Value), ToScreen(corners(1).Key, corners(1).Value))
                Else
                    Dim pts = {corners(0), corners(1), corners(3), corners(2)}.Select(Function(p) ToScreen(p.Key, p.Value)).ToArray()
                    e.Graphics.DrawPolygon(pen, pts)
                End If
                Dim label = ToScreen(s.Cells("PinX").ResultIU, s.Cells("PinY").ResultIU)
                e.Graphics.DrawString(If(s.Text.Length > 0, s.Text, s.Name), Font, Brushes.Black, label)
            Next
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim window = App?.ActiveWindow
            If window Is Nothing OrElse window.Page Is Nothing Then Return
            Dim x = (e.X - 20) / PixelsPerInch(), y = (ClientSize.Height - 20 - e.Y) / PixelsPerInch()
            Dim hit = DirectCast(window.Page, Page)._shapes.LastOrDefault(Function(s)
                                                                               Dim l, b, r, t As Double
                                                                               s.BoundingBox(0, l, b, r, t)
                                                                               Return x >= l AndAlso x <= r AndAlso y >= b AndAlso y <= t
                                                                           End Function)
            If hit Is Nothing Then window.DeselectAll() Else window.Select(hit, CShort(VisSelectArgs.visDeselectAll + VisSelectArgs.visSelect))
            Invalidate()
        End Sub

        Private Function DraggedMaster(ByVal data As IDataObject) As Master
            If data Is Nothing OrElse App Is Nothing OrElse App.ActivePage Is Nothing Then Return Nothing
            Return TryCast(data.GetData(GetType(Master)), Master)
        End Function

        Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
            MyBase.OnDragEnter(e)
            e.Effect = If(DraggedMaster(e.Data) Is Nothing, DragDropEffects.None, e.AllowedEffect And DragDropEffects.Copy)
        End Sub

        Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
            MyBase.OnDragOver(e)
            e.Effect = If(DraggedMaster(e.Data) Is Nothing, DragDropEffects.None, e.AllowedEffect And DragDropEffects.Copy)
        End Sub

        ''' <summary>Drops the master on the active page where the mouse let go (e.X, e.Y are screen points).</summary>
        Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
            MyBase.OnDragDrop(e)
            Dim master = DraggedMaster(e.Data)
            If master Is Nothing Then Return
            Dim at = PointToClient(New Point(e.X, e.Y))
            Dim window = App.ActiveWindow
            Dim shape = DirectCast(window.Page, Page).Drop(master, (at.X - 20) / PixelsPerInch(), (ClientSize.Height - 20 - at.Y) / PixelsPerInch())
            window.Select(shape, CShort(VisSelectArgs.visDeselectAll + VisSelectArgs.visSelect))
            Invalidate()
        End Sub
    End Class

End Namespace
