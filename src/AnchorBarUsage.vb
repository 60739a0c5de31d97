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
    ''' window's Visible property shows and hides the panel. A window of this process (the
    ''' stand-in's) takes the form as a control; Visio's is a native window, which the form is
    ''' parented to with user32 and sized to.
    ''' </summary>
    Sub AddFormToAnchorWindow(window As Visio.Window, form As Form)
        Dim handle As New IntPtr(window.WindowHandle32)
        Dim clientArea As Control = Control.FromHandle(handle)
        form.TopLevel = False
        form.FormBorderStyle = FormBorderStyle.None
        If clientArea Is Nothing Then
            ' A client rectangle starts at 0,0, so its right and bottom land in Width and Height.
            Dim area As Rectangle
            SetParent(form.Handle, handle)
            GetClientRect(handle, area)
            form.SetBounds(0, 0, area.Width, area.Height)
        Else
            form.Dock = DockStyle.Fill
            clientArea.Controls.Add(form)
        End If
        form.Show()
    End Sub

    Private Declare Function SetParent Lib "user32" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
    Private Declare Function GetClientRect Lib "user32" (ByVal hWnd As IntPtr, ByRef lpRect As Rectangle) As Boolean

End Module
