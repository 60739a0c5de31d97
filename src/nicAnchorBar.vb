' Declares the designer-managed half of a Windows Forms window used alongside Visio: the controls
' the form exposes and the private state its other code works with. Dispose releases the
' designer's component container before handing off to the base form, so anything created through
' that container goes away with the window. The controls are Friend and WithEvents, so handlers
' elsewhere in the class can bind to them with Handles clauses. The private fields hold a Visio
' Application and Window reference, a sorted string-to-integer table, the current tree and list
' selection, and fixed numeric constants.
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop.Visio
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class nicAnchorBar
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit dispose (disposing True), never on
        ' the finalizer path; the Nothing check covers a form whose container was never created.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs on both paths so the form's own handle and child controls are always
        ' released.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each item is WithEvents, so a Handles clause on a method of this class binds its Click
    ''' without AddHandler, and assigning a new instance to the field moves those handlers to it.
    ''' </summary>
    Friend WithEvents TXHideOnThisAndAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TXHideOnThisItemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TXHideOnAllItemsWithinThisToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AssetDataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ADShowForThisAndAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ADShowForThisItemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ADShowForAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ADHideForThisAndAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ADHideForThisItemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ADHideForAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DisplayAssetNameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DANIncludeForThisAndAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DANIncludeForThisItemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DANIncludeForAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DANExcludeForThisAndAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DANExcludeForThisItemOnlyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DANExcludeForAllItemsWithinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisplayPartNumberToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DPAIncludeForThisItemOnlyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DPAIncludeForAllItemsWithinToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DPAExcludeForThisItemOnlyToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DPAExcludeForAllItemsWithinToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem8 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' Like the menu items, these control fields stay Nothing until assigned, so no handler should
    ''' touch them before the form is built.
    ''' </summary>
    Friend WithEvents tpgSearch As System.Windows.Forms.TabPage
    Friend WithEvents prgSearch As System.Windows.Forms.PropertyGrid
    Friend WithEvents tlpCriteria As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbbWhat As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txbMatch As System.Windows.Forms.TextBox
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lsvResults As System.Windows.Forms.ListView
    Friend WithEvents spcResult As System.Windows.Forms.SplitContainer
    Friend WithEvents pcbResult As System.Windows.Forms.PictureBox
    Friend WithEvents CheckBoxZoomResult As System.Windows.Forms.CheckBox
    Friend WithEvents TabControlResults As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TableLayoutPanelImage As System.Windows.Forms.TableLayoutPanel

    #Region " Members "

    'Externally tracked treenodes (for reorganisation)
    Private tnLast As TreeNode
    ''' <summary>
    ''' Both strings have no initialiser and start as Nothing until set.
    ''' </summary>
    Private nextKey As String
    Private nextName As String

    ''' <summary>
    ''' Keys stay sorted by the default string comparer and must be unique: Add with an existing key
    ''' throws, while assigning through the indexer overwrites the count. The field is Nothing until
    ''' a list is created.
    ''' </summary>
    Private _BOM As SortedList(Of String, Integer)
    ''' <summary>
    ''' Starts at zero until assigned.
    ''' </summary>
    Private _groupColumn As Integer

    'Selector treenodedictionary for hierarchy import

    'Keyboard modifiers
    Const CtrlMask As Byte = 8

    ''' <summary>
    ''' Both start as Nothing, so code reading the current selection has to allow for no node or
    ''' item being selected.
    ''' </summary>
    Private _selNode As TreeNode
    Private _selItem As ListViewItem

    ''' <summary>
    ''' Holds a live COM reference to Visio's Application for as long as the form keeps it.
    ''' </summary>
    Private visioApplication As Application

    ''' <summary>
    ''' Fully qualified to the Visio interop Window type, so it cannot be confused with any
    ''' form-level window type.
    ''' </summary>
    Private theAnchorWindow As Microsoft.Office.Interop.Visio.Window

    ''' <summary>
    ''' offsetDistance and spatialTolerance share the value 1.5 but are separate constants, so
    ''' either can change without affecting the other.
    ''' </summary>
    Const offsetDistance As Double = 1.5
    Const spatialTolerance As Double = 1.5
    ''' <summary>
    ''' Kept as a named constant so any check against this particular error number reads by name
    ''' rather than as a bare literal.
    ''' </summary>
    Const cancelErrorCode As Integer = -2032466955

    #End Region

End Class
