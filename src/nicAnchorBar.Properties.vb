Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Visio
Partial Public Class nicAnchorBar
    Inherits System.Windows.Forms.Form

    'Additional Fields for Search TAB
    'For searching multiple objects within a Visio Document
    ''' <summary>
    ''' Runs off the UI thread, so its results should reach the tree and list controls only through
    ''' its progress or completion events.
    ''' </summary>
    Private WithEvents BOMWorker As BackgroundWorker

#Region "Form Level variables"
    'Form Level Drawing object to be used as appropriate
#End Region

#Region "Properties"
    ''' <summary>
    ''' Each call adds the child under tnLast and then makes that child the new tnLast, so repeated
    ''' calls build a chain one level deeper each time rather than siblings. tnLast must already
    ''' refer to a node before the first call, or the call fails with a null reference.
    ''' </summary>
    Public Sub AddUnderLastNode(ByVal i As Integer)
        ' Last node added to last node, not the root node???
        tnLast = tnLast.Nodes.Add(nextKey, nextName)
    End Sub
    'Add the appropriate properties for communicating with Tools
    'eg Drawing object and anchorwindow object
    Public ReadOnly Property Drawing() As nicDrawing
        Get
            ' Returns Nothing until theDrawing has been assigned.
            Return theDrawing
        End Get
    End Property
    ''' <summary>
    ''' The property exposes a Visio interop type, so it is marked non-CLS-compliant to keep an
    ''' assembly-level compliance claim from warning on it.
    ''' </summary>
    <CLSCompliant(False)>
    Public ReadOnly Property AnchorWindow() As Microsoft.Office.Interop.Visio.Window
        Get
            Return theAnchorWindow
        End Get
    End Property
#End Region

End Class
