Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Creates the Visio anchor-bar window that holds the MineRo Explorer panel and puts the panel's
''' form inside it.
''' </summary>
Friend Module AnchorBarUsage

    ''' <summary>
    ''' Adds the anchor-bar window. With an active window it becomes a child window of the
    ''' drawing's window, which is where nicDrawing.ToggleExplorerWindow looks for it; with none it
    ''' is added to the application's windows.
    ''' </summary>
    ''' <returns>The new anchor window.</returns>
    Function AddAnchorWindow(visioApplication As Visio.Application, caption As String, windowStates As Object, windowType As Object) As Visio.Window
        Dim drawingWindow As Visio.Window = visioApplication.ActiveWindow
        If drawingWindow IsNot Nothing Then
            Return drawingWindow.Windows.Add(caption, windowStates, windowType)
        End If
        Return visioApplication.Windows.Add(caption, windowStates, windowType)
    End Function

    ''' <summary>
    ''' Shows the form frameless inside the window's client area and filling it, so that the
    ''' window's Visible property shows and hides the panel.
    ''' </summary>
    Sub AddFormToAnchorWindow(window As Visio.Window, form As Form)
        ' The window's client area is the control behind its handle.
        Dim clientArea As Control = Control.FromHandle(New IntPtr(window.WindowHandle32))
        If clientArea Is Nothing Then
            Throw New InvalidOperationException("The anchor window """ & window.Caption & """ has no client area to host the panel.")
        End If
        form.TopLevel = False
        form.FormBorderStyle = FormBorderStyle.None
        form.Dock = DockStyle.Fill
        clientArea.Controls.Add(form)
        form.Show()
    End Sub

End Module
