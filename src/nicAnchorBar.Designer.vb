Partial Class nicAnchorBar
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim ListViewItem2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Please wait, getting products ....")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(nicAnchorBar))
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Reading stencils...")
        Me.tbcMain = New System.Windows.Forms.TabControl
        Me.tpgSearch = New System.Windows.Forms.TabPage
        Me.tlpCriteria = New System.Windows.Forms.TableLayoutPanel
        Me.spcResult = New System.Windows.Forms.SplitContainer
        Me.lsvResults = New System.Windows.Forms.ListView
        Me.imlSelector = New System.Windows.Forms.ImageList(Me.components)
        Me.TabControlResults = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.prgSearch = New System.Windows.Forms.PropertyGrid
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.TableLayoutPanelImage = New System.Windows.Forms.TableLayoutPanel
        Me.pcbResult = New System.Windows.Forms.PictureBox
        Me.CheckBoxZoomResult = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cbbWhat = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txbMatch = New System.Windows.Forms.TextBox
        Me.btnSearch = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.tpgSelector = New System.Windows.Forms.TabPage
        Me.spcSelector = New System.Windows.Forms.SplitContainer
        Me.tvwSelector = New System.Windows.Forms.TreeView
        Me.cmsSelector = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.WebPageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SelectInPageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CountToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CountInPageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CountInDocumentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InExplorerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.spcDetail = New System.Windows.Forms.SplitContainer
        Me.prgSelector = New System.Windows.Forms.PropertyGrid
        Me.tlpProductSelectorImage = New System.Windows.Forms.TableLayoutPanel
        Me.pcbPoduct = New System.Windows.Forms.PictureBox
        Me.CheckBoxZoom = New System.Windows.Forms.CheckBox
        Me.tpgExplorer = New System.Windows.Forms.TabPage
        Me.spcDocument = New System.Windows.Forms.SplitContainer
        Me.tvwExplorer = New System.Windows.Forms.TreeView
        Me.cmsExplorer = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RefreshToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator
        Me.ExportToExcelToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToClipboardToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator
        Me.TextToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TXShowOnThisAndAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TXShowOnThisItemOnlyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TXShowOnAllItemsWithinThisToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator
        Me.TXHideOnThisAndAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TXHideOnThisItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TXHideOnAllItemsWithinThisToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AssetDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ADShowForThisAndAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ADShowForThisItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ADShowForAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripSeparator
        Me.ADHideForThisAndAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ADHideForThisItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ADHideForAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripSeparator
        Me.DisplayAssetNameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DANIncludeForThisAndAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DANIncludeForThisItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DANIncludeForAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem9 = New System.Windows.Forms.ToolStripSeparator
        Me.DANExcludeForThisAndAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DANExcludeForThisItemOnlyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DANExcludeForAllItemsWithinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DisplayPartNumberToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DPAIncludeForThisItemOnlyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DPAIncludeForAllItemsWithinToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem10 = New System.Windows.Forms.ToolStripSeparator
        Me.DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DPAExcludeForThisItemOnlyToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DPAExcludeForAllItemsWithinToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem8 = New System.Windows.Forms.ToolStripSeparator
        Me.HelpToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.imlExplorer = New System.Windows.Forms.ImageList(Me.components)
        Me.MenuStripDocument = New System.Windows.Forms.MenuStrip
        Me.ExplorerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ShowToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.RefreshToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToClipboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ListViewBOM = New System.Windows.Forms.ListView
        Me.ContextMenuStripBOM = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExportToExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToClipboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator
        Me.HelpToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.tpgOptions = New System.Windows.Forms.TabPage
        Me.tlpOptions = New System.Windows.Forms.TableLayoutPanel
        Me.ListViewSelection = New System.Windows.Forms.ListView
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.CountryCombo = New System.Windows.Forms.ComboBox
        Me.lblCountry = New System.Windows.Forms.Label
        Me.GotoWebButton = New System.Windows.Forms.Button
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider
        Me.tbcMain.SuspendLayout()
        Me.tpgSearch.SuspendLayout()
        Me.tlpCriteria.SuspendLayout()
        CType(Me.spcResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spcResult.Panel1.SuspendLayout()
        Me.spcResult.Panel2.SuspendLayout()
        Me.spcResult.SuspendLayout()
        Me.TabControlResults.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TableLayoutPanelImage.SuspendLayout()
        CType(Me.pcbResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpgSelector.SuspendLayout()
        CType(Me.spcSelector, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spcSelector.Panel1.SuspendLayout()
        Me.spcSelector.Panel2.SuspendLayout()
        Me.spcSelector.SuspendLayout()
        Me.cmsSelector.SuspendLayout()
        CType(Me.spcDetail, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spcDetail.Panel1.SuspendLayout()
        Me.spcDetail.Panel2.SuspendLayout()
        Me.spcDetail.SuspendLayout()
        Me.tlpProductSelectorImage.SuspendLayout()
        CType(Me.pcbPoduct, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpgExplorer.SuspendLayout()
        CType(Me.spcDocument, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spcDocument.Panel1.SuspendLayout()
        Me.spcDocument.Panel2.SuspendLayout()
        Me.spcDocument.SuspendLayout()
        Me.cmsExplorer.SuspendLayout()
        Me.MenuStripDocument.SuspendLayout()
        Me.ContextMenuStripBOM.SuspendLayout()
        Me.tpgOptions.SuspendLayout()
        Me.tlpOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbcMain
        '
        Me.tbcMain.Controls.Add(Me.tpgSearch)
        Me.tbcMain.Controls.Add(Me.tpgSelector)
        Me.tbcMain.Controls.Add(Me.tpgExplorer)
        Me.tbcMain.Controls.Add(Me.tpgOptions)
        Me.tbcMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbcMain.Location = New System.Drawing.Point(0, 0)
        Me.tbcMain.Margin = New System.Windows.Forms.Padding(4)
        Me.tbcMain.Name = "tbcMain"
        Me.tbcMain.SelectedIndex = 0
        Me.tbcMain.Size = New System.Drawing.Size(445, 519)
        Me.tbcMain.TabIndex = 0
        '
        'tpgSearch
        '
        Me.tpgSearch.Controls.Add(Me.tlpCriteria)
        Me.tpgSearch.Location = New System.Drawing.Point(4, 25)
        Me.tpgSearch.Name = "tpgSearch"
        Me.tpgSearch.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgSearch.Size = New System.Drawing.Size(437, 490)
        Me.tpgSearch.TabIndex = 3
        Me.tpgSearch.Text = "Product Search"
        Me.tpgSearch.UseVisualStyleBackColor = True
        '
        'tlpCriteria
        '
        Me.tlpCriteria.ColumnCount = 2
        Me.tlpCriteria.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.tlpCriteria.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 70.0!))
        Me.tlpCriteria.Controls.Add(Me.spcResult, 0, 3)
        Me.tlpCriteria.Controls.Add(Me.Label1, 0, 0)
        Me.tlpCriteria.Controls.Add(Me.cbbWhat, 1, 0)
        Me.tlpCriteria.Controls.Add(Me.Label2, 0, 1)
        Me.tlpCriteria.Controls.Add(Me.txbMatch, 1, 1)
        Me.tlpCriteria.Controls.Add(Me.btnSearch, 1, 2)
        Me.tlpCriteria.Controls.Add(Me.Label3, 0, 2)
        Me.tlpCriteria.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpCriteria.Location = New System.Drawing.Point(3, 3)
        Me.tlpCriteria.Name = "tlpCriteria"
        Me.tlpCriteria.RowCount = 5
        Me.tlpCriteria.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tlpCriteria.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tlpCriteria.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tlpCriteria.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpCriteria.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpCriteria.Size = New System.Drawing.Size(431, 484)
        Me.tlpCriteria.TabIndex = 1
        '
        'spcResult
        '
        Me.tlpCriteria.SetColumnSpan(Me.spcResult, 2)
        Me.spcResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spcResult.Location = New System.Drawing.Point(3, 93)
        Me.spcResult.Name = "spcResult"
        Me.spcResult.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spcResult.Panel1
        '
        Me.spcResult.Panel1.Controls.Add(Me.lsvResults)
        '
        'spcResult.Panel2
        '
        Me.spcResult.Panel2.Controls.Add(Me.TabControlResults)
        Me.tlpCriteria.SetRowSpan(Me.spcResult, 2)
        Me.spcResult.Size = New System.Drawing.Size(425, 388)
        Me.spcResult.SplitterDistance = 213
        Me.spcResult.TabIndex = 0
        '
        'lsvResults
        '
        Me.lsvResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvResults.HideSelection = False
        Me.lsvResults.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem2})
        Me.lsvResults.LargeImageList = Me.imlSelector
        Me.lsvResults.Location = New System.Drawing.Point(0, 0)
        Me.lsvResults.MultiSelect = False
        Me.lsvResults.Name = "lsvResults"
        Me.lsvResults.Size = New System.Drawing.Size(425, 213)
        Me.lsvResults.SmallImageList = Me.imlSelector
        Me.lsvResults.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvResults.TabIndex = 6
        Me.lsvResults.UseCompatibleStateImageBehavior = False
        Me.lsvResults.View = System.Windows.Forms.View.List
        '
        'imlSelector
        '
        Me.imlSelector.ImageStream = CType(resources.GetObject("imlSelector.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlSelector.TransparentColor = System.Drawing.Color.Magenta
        Me.imlSelector.Images.SetKeyName(0, "Book_StackOfReports.bmp")
        Me.imlSelector.Images.SetKeyName(1, "book_report.bmp")
        Me.imlSelector.Images.SetKeyName(2, "Legend.bmp")
        Me.imlSelector.Images.SetKeyName(3, "Properties.bmp")
        '
        'TabControlResults
        '
        Me.TabControlResults.Controls.Add(Me.TabPage1)
        Me.TabControlResults.Controls.Add(Me.TabPage2)
        Me.TabControlResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlResults.Location = New System.Drawing.Point(0, 0)
        Me.TabControlResults.Name = "TabControlResults"
        Me.TabControlResults.SelectedIndex = 0
        Me.TabControlResults.Size = New System.Drawing.Size(425, 171)
        Me.TabControlResults.TabIndex = 7
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.prgSearch)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(417, 142)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Detail"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'prgSearch
        '
        Me.prgSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.prgSearch.Location = New System.Drawing.Point(3, 3)
        Me.prgSearch.Margin = New System.Windows.Forms.Padding(4)
        Me.prgSearch.Name = "prgSearch"
        Me.prgSearch.Size = New System.Drawing.Size(411, 136)
        Me.prgSearch.TabIndex = 2
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.TableLayoutPanelImage)
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(417, 142)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Image"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TableLayoutPanelImage
        '
        Me.TableLayoutPanelImage.ColumnCount = 1
        Me.TableLayoutPanelImage.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelImage.Controls.Add(Me.pcbResult, 0, 1)
        Me.TableLayoutPanelImage.Controls.Add(Me.CheckBoxZoomResult, 0, 0)
        Me.TableLayoutPanelImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanelImage.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanelImage.Name = "TableLayoutPanelImage"
        Me.TableLayoutPanelImage.RowCount = 2
        Me.TableLayoutPanelImage.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanelImage.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelImage.Size = New System.Drawing.Size(411, 136)
        Me.TableLayoutPanelImage.TabIndex = 0
        '
        'pcbResult
        '
        Me.pcbResult.BackColor = System.Drawing.Color.WhiteSmoke
        Me.pcbResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcbResult.Location = New System.Drawing.Point(4, 34)
        Me.pcbResult.Margin = New System.Windows.Forms.Padding(4)
        Me.pcbResult.Name = "pcbResult"
        Me.pcbResult.Size = New System.Drawing.Size(403, 98)
        Me.pcbResult.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pcbResult.TabIndex = 0
        Me.pcbResult.TabStop = False
        '
        'CheckBoxZoomResult
        '
        Me.CheckBoxZoomResult.AutoSize = True
        Me.CheckBoxZoomResult.Checked = True
        Me.CheckBoxZoomResult.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxZoomResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckBoxZoomResult.Location = New System.Drawing.Point(4, 4)
        Me.CheckBoxZoomResult.Margin = New System.Windows.Forms.Padding(4)
        Me.CheckBoxZoomResult.Name = "CheckBoxZoomResult"
        Me.CheckBoxZoomResult.Size = New System.Drawing.Size(403, 22)
        Me.CheckBoxZoomResult.TabIndex = 1
        Me.CheckBoxZoomResult.Text = "Zoom image ?"
        Me.CheckBoxZoomResult.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(123, 30)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "What:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbbWhat
        '
        Me.cbbWhat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbbWhat.FormattingEnabled = True
        Me.cbbWhat.Location = New System.Drawing.Point(132, 3)
        Me.cbbWhat.Name = "cbbWhat"
        Me.cbbWhat.Size = New System.Drawing.Size(296, 24)
        Me.cbbWhat.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Location = New System.Drawing.Point(3, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(123, 30)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Match:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txbMatch
        '
        Me.txbMatch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txbMatch.Location = New System.Drawing.Point(132, 33)
        Me.txbMatch.Name = "txbMatch"
        Me.txbMatch.Size = New System.Drawing.Size(296, 22)
        Me.txbMatch.TabIndex = 3
        '
        'btnSearch
        '
        Me.btnSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnSearch.Location = New System.Drawing.Point(132, 63)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(296, 24)
        Me.btnSearch.TabIndex = 4
        Me.btnSearch.Text = "Find"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label3.Location = New System.Drawing.Point(3, 60)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(123, 30)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Results"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'tpgSelector
        '
        Me.tpgSelector.Controls.Add(Me.spcSelector)
        Me.tpgSelector.Location = New System.Drawing.Point(4, 25)
        Me.tpgSelector.Margin = New System.Windows.Forms.Padding(4)
        Me.tpgSelector.Name = "tpgSelector"
        Me.tpgSelector.Padding = New System.Windows.Forms.Padding(4)
        Me.tpgSelector.Size = New System.Drawing.Size(437, 490)
        Me.tpgSelector.TabIndex = 1
        Me.tpgSelector.Text = "Product Selector"
        Me.tpgSelector.UseVisualStyleBackColor = True
        '
        'spcSelector
        '
        Me.spcSelector.BackColor = System.Drawing.Color.Silver
        Me.spcSelector.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spcSelector.Location = New System.Drawing.Point(4, 4)
        Me.spcSelector.Margin = New System.Windows.Forms.Padding(4)
        Me.spcSelector.Name = "spcSelector"
        '
        'spcSelector.Panel1
        '
        Me.spcSelector.Panel1.Controls.Add(Me.tvwSelector)
        '
        'spcSelector.Panel2
        '
        Me.spcSelector.Panel2.Controls.Add(Me.spcDetail)
        Me.spcSelector.Size = New System.Drawing.Size(429, 482)
        Me.spcSelector.SplitterDistance = 191
        Me.spcSelector.SplitterWidth = 5
        Me.spcSelector.TabIndex = 3
        '
        'tvwSelector
        '
        Me.tvwSelector.ContextMenuStrip = Me.cmsSelector
        Me.tvwSelector.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwSelector.FullRowSelect = True
        Me.tvwSelector.HideSelection = False
        Me.tvwSelector.ImageIndex = 0
        Me.tvwSelector.ImageList = Me.imlSelector
        Me.tvwSelector.Location = New System.Drawing.Point(0, 0)
        Me.tvwSelector.Margin = New System.Windows.Forms.Padding(4)
        Me.tvwSelector.Name = "tvwSelector"
        TreeNode2.Name = "Node0"
        TreeNode2.Text = "Reading stencils..."
        Me.tvwSelector.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode2})
        Me.tvwSelector.SelectedImageIndex = 0
        Me.tvwSelector.Size = New System.Drawing.Size(191, 482)
        Me.tvwSelector.TabIndex = 0
        '
        'cmsSelector
        '
        Me.cmsSelector.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsSelector.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.WebPageToolStripMenuItem, Me.SelectInPageToolStripMenuItem, Me.CountToolStripMenuItem, Me.RefreshToolStripMenuItem, Me.ToolStripMenuItem1, Me.HelpToolStripMenuItem})
        Me.cmsSelector.Name = "cmsSelector"
        Me.cmsSelector.Size = New System.Drawing.Size(183, 140)
        '
        'WebPageToolStripMenuItem
        '
        Me.WebPageToolStripMenuItem.Name = "WebPageToolStripMenuItem"
        Me.WebPageToolStripMenuItem.Size = New System.Drawing.Size(182, 26)
        Me.WebPageToolStripMenuItem.Text = "Visit web page"
        '
        'SelectInPageToolStripMenuItem
        '
        Me.SelectInPageToolStripMenuItem.Name = "SelectInPageToolStripMenuItem"
        Me.SelectInPageToolStripMenuItem.Size = New System.Drawing.Size(182, 26)
        Me.SelectInPageToolStripMenuItem.Text = "Select in Page"
        '
        'CountToolStripMenuItem
        '
        Me.CountToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CountInPageToolStripMenuItem, Me.CountInDocumentToolStripMenuItem, Me.InExplorerToolStripMenuItem})
        Me.CountToolStripMenuItem.Name = "CountToolStripMenuItem"
        Me.CountToolStripMenuItem.Size = New System.Drawing.Size(182, 26)
        Me.CountToolStripMenuItem.Text = "Count"
        '
        'CountInPageToolStripMenuItem
        '
        Me.CountInPageToolStripMenuItem.Name = "CountInPageToolStripMenuItem"
        Me.CountInPageToolStripMenuItem.Size = New System.Drawing.Size(169, 26)
        Me.CountInPageToolStripMenuItem.Text = "In Page"
        '
        'CountInDocumentToolStripMenuItem
        '
        Me.CountInDocumentToolStripMenuItem.Name = "CountInDocumentToolStripMenuItem"
        Me.CountInDocumentToolStripMenuItem.Size = New System.Drawing.Size(169, 26)
        Me.CountInDocumentToolStripMenuItem.Text = "In Document"
        '
        'InExplorerToolStripMenuItem
        '
        Me.InExplorerToolStripMenuItem.Name = "InExplorerToolStripMenuItem"
        Me.InExplorerToolStripMenuItem.Size = New System.Drawing.Size(169, 26)
        Me.InExplorerToolStripMenuItem.Text = "In Explorer"
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(182, 26)
        Me.RefreshToolStripMenuItem.Text = "Refresh"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(179, 6)
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(182, 26)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'spcDetail
        '
        Me.spcDetail.BackColor = System.Drawing.Color.Silver
        Me.spcDetail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spcDetail.Location = New System.Drawing.Point(0, 0)
        Me.spcDetail.Margin = New System.Windows.Forms.Padding(4)
        Me.spcDetail.Name = "spcDetail"
        Me.spcDetail.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spcDetail.Panel1
        '
        Me.spcDetail.Panel1.Controls.Add(Me.prgSelector)
        '
        'spcDetail.Panel2
        '
        Me.spcDetail.Panel2.Controls.Add(Me.tlpProductSelectorImage)
        Me.spcDetail.Size = New System.Drawing.Size(233, 482)
        Me.spcDetail.SplitterDistance = 266
        Me.spcDetail.SplitterWidth = 5
        Me.spcDetail.TabIndex = 0
        '
        'prgSelector
        '
        Me.prgSelector.Dock = System.Windows.Forms.DockStyle.Fill
        Me.prgSelector.Location = New System.Drawing.Point(0, 0)
        Me.prgSelector.Margin = New System.Windows.Forms.Padding(4)
        Me.prgSelector.Name = "prgSelector"
        Me.prgSelector.Size = New System.Drawing.Size(233, 266)
        Me.prgSelector.TabIndex = 0
        '
        'tlpProductSelectorImage
        '
        Me.tlpProductSelectorImage.ColumnCount = 2
        Me.tlpProductSelectorImage.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpProductSelectorImage.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpProductSelectorImage.Controls.Add(Me.pcbPoduct, 0, 1)
        Me.tlpProductSelectorImage.Controls.Add(Me.CheckBoxZoom, 0, 0)
        Me.tlpProductSelectorImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpProductSelectorImage.Location = New System.Drawing.Point(0, 0)
        Me.tlpProductSelectorImage.Margin = New System.Windows.Forms.Padding(4)
        Me.tlpProductSelectorImage.Name = "tlpProductSelectorImage"
        Me.tlpProductSelectorImage.RowCount = 2
        Me.tlpProductSelectorImage.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 39.0!))
        Me.tlpProductSelectorImage.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpProductSelectorImage.Size = New System.Drawing.Size(233, 211)
        Me.tlpProductSelectorImage.TabIndex = 1
        '
        'pcbPoduct
        '
        Me.pcbPoduct.BackColor = System.Drawing.Color.WhiteSmoke
        Me.tlpProductSelectorImage.SetColumnSpan(Me.pcbPoduct, 2)
        Me.pcbPoduct.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcbPoduct.Location = New System.Drawing.Point(4, 43)
        Me.pcbPoduct.Margin = New System.Windows.Forms.Padding(4)
        Me.pcbPoduct.Name = "pcbPoduct"
        Me.pcbPoduct.Size = New System.Drawing.Size(225, 164)
        Me.pcbPoduct.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pcbPoduct.TabIndex = 0
        Me.pcbPoduct.TabStop = False
        '
        'CheckBoxZoom
        '
        Me.CheckBoxZoom.AutoSize = True
        Me.CheckBoxZoom.Checked = True
        Me.CheckBoxZoom.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tlpProductSelectorImage.SetColumnSpan(Me.CheckBoxZoom, 2)
        Me.CheckBoxZoom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckBoxZoom.Location = New System.Drawing.Point(4, 4)
        Me.CheckBoxZoom.Margin = New System.Windows.Forms.Padding(4)
        Me.CheckBoxZoom.Name = "CheckBoxZoom"
        Me.CheckBoxZoom.Size = New System.Drawing.Size(225, 31)
        Me.CheckBoxZoom.TabIndex = 1
        Me.CheckBoxZoom.Text = "Zoom image ?"
        Me.CheckBoxZoom.UseVisualStyleBackColor = True
        '
        'tpgExplorer
        '
        Me.tpgExplorer.Controls.Add(Me.spcDocument)
        Me.tpgExplorer.Location = New System.Drawing.Point(4, 25)
        Me.tpgExplorer.Margin = New System.Windows.Forms.Padding(4)
        Me.tpgExplorer.Name = "tpgExplorer"
        Me.tpgExplorer.Padding = New System.Windows.Forms.Padding(4)
        Me.tpgExplorer.Size = New System.Drawing.Size(437, 490)
        Me.tpgExplorer.TabIndex = 0
        Me.tpgExplorer.Text = "Document Explorer"
        Me.tpgExplorer.UseVisualStyleBackColor = True
        '
        'spcDocument
        '
        Me.spcDocument.BackColor = System.Drawing.Color.Silver
        Me.spcDocument.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spcDocument.Location = New System.Drawing.Point(4, 4)
        Me.spcDocument.Margin = New System.Windows.Forms.Padding(4)
        Me.spcDocument.Name = "spcDocument"
        Me.spcDocument.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spcDocument.Panel1
        '
        Me.spcDocument.Panel1.Controls.Add(Me.tvwExplorer)
        Me.spcDocument.Panel1.Controls.Add(Me.MenuStripDocument)
        '
        'spcDocument.Panel2
        '
        Me.spcDocument.Panel2.Controls.Add(Me.ListViewBOM)
        Me.spcDocument.Size = New System.Drawing.Size(429, 482)
        Me.spcDocument.SplitterDistance = 296
        Me.spcDocument.SplitterWidth = 5
        Me.spcDocument.TabIndex = 1
        '
        'tvwExplorer
        '
        Me.tvwExplorer.ContextMenuStrip = Me.cmsExplorer
        Me.tvwExplorer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwExplorer.HideSelection = False
        Me.tvwExplorer.ImageIndex = 0
        Me.tvwExplorer.ImageList = Me.imlExplorer
        Me.tvwExplorer.Location = New System.Drawing.Point(0, 28)
        Me.tvwExplorer.Margin = New System.Windows.Forms.Padding(4)
        Me.tvwExplorer.Name = "tvwExplorer"
        Me.tvwExplorer.SelectedImageIndex = 0
        Me.tvwExplorer.Size = New System.Drawing.Size(429, 268)
        Me.tvwExplorer.TabIndex = 0
        '
        'cmsExplorer
        '
        Me.cmsExplorer.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsExplorer.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowToolStripMenuItem, Me.RefreshToolStripMenuItem1, Me.ToolStripMenuItem2, Me.ExportToExcelToolStripMenuItem1, Me.CopyToClipboardToolStripMenuItem1, Me.ToolStripMenuItem4, Me.TextToolStripMenuItem, Me.AssetDataToolStripMenuItem, Me.ToolStripMenuItem7, Me.DisplayAssetNameToolStripMenuItem, Me.DisplayPartNumberToolStripMenuItem, Me.ToolStripMenuItem8, Me.HelpToolStripMenuItem1})
        Me.cmsExplorer.Name = "ContextMenuStrip1"
        Me.cmsExplorer.Size = New System.Drawing.Size(221, 262)
        '
        'ShowToolStripMenuItem
        '
        Me.ShowToolStripMenuItem.Name = "ShowToolStripMenuItem"
        Me.ShowToolStripMenuItem.Size = New System.Drawing.Size(220, 26)
        Me.ShowToolStripMenuItem.Text = "Show"
        '
        'RefreshToolStripMenuItem1
        '
        Me.RefreshToolStripMenuItem1.Name = "RefreshToolStripMenuItem1"
        Me.RefreshToolStripMenuItem1.Size = New System.Drawing.Size(220, 26)
        Me.RefreshToolStripMenuItem1.Text = "Refresh"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(217, 6)
        '
        'ExportToExcelToolStripMenuItem1
        '
        Me.ExportToExcelToolStripMenuItem1.Name = "ExportToExcelToolStripMenuItem1"
        Me.ExportToExcelToolStripMenuItem1.Size = New System.Drawing.Size(220, 26)
        Me.ExportToExcelToolStripMenuItem1.Text = "Export to Excel ..."
        '
        'CopyToClipboardToolStripMenuItem1
        '
        Me.CopyToClipboardToolStripMenuItem1.Name = "CopyToClipboardToolStripMenuItem1"
        Me.CopyToClipboardToolStripMenuItem1.Size = New System.Drawing.Size(220, 26)
        Me.CopyToClipboardToolStripMenuItem1.Text = "Copy to clipboard"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(217, 6)
        '
        'TextToolStripMenuItem
        '
        Me.TextToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TXShowOnThisAndAllItemsWithinToolStripMenuItem, Me.TXShowOnThisItemOnlyToolStripMenuItem, Me.TXShowOnAllItemsWithinThisToolStripMenuItem, Me.ToolStripMenuItem6, Me.TXHideOnThisAndAllItemsWithinToolStripMenuItem, Me.TXHideOnThisItemToolStripMenuItem, Me.TXHideOnAllItemsWithinThisToolStripMenuItem})
        Me.TextToolStripMenuItem.Name = "TextToolStripMenuItem"
        Me.TextToolStripMenuItem.Size = New System.Drawing.Size(220, 26)
        Me.TextToolStripMenuItem.Text = "Text"
        '
        'TXShowOnThisAndAllItemsWithinToolStripMenuItem
        '
        Me.TXShowOnThisAndAllItemsWithinToolStripMenuItem.Name = "TXShowOnThisAndAllItemsWithinToolStripMenuItem"
        Me.TXShowOnThisAndAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(301, 26)
        Me.TXShowOnThisAndAllItemsWithinToolStripMenuItem.Text = "Show on this and all items within"
        '
        'TXShowOnThisItemOnlyToolStripMenuItem
        '
        Me.TXShowOnThisItemOnlyToolStripMenuItem.Name = "TXShowOnThisItemOnlyToolStripMenuItem"
        Me.TXShowOnThisItemOnlyToolStripMenuItem.Size = New System.Drawing.Size(301, 26)
        Me.TXShowOnThisItemOnlyToolStripMenuItem.Text = "Show on this item only"
        '
        'TXShowOnAllItemsWithinThisToolStripMenuItem
        '
        Me.TXShowOnAllItemsWithinThisToolStripMenuItem.Name = "TXShowOnAllItemsWithinThisToolStripMenuItem"
        Me.TXShowOnAllItemsWithinThisToolStripMenuItem.Size = New System.Drawing.Size(301, 26)
        Me.TXShowOnAllItemsWithinThisToolStripMenuItem.Text = "Show on all items within this"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(298, 6)
        '
        'TXHideOnThisAndAllItemsWithinToolStripMenuItem
        '
        Me.TXHideOnThisAndAllItemsWithinToolStripMenuItem.Name = "TXHideOnThisAndAllItemsWithinToolStripMenuItem"
        Me.TXHideOnThisAndAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(301, 26)
        Me.TXHideOnThisAndAllItemsWithinToolStripMenuItem.Text = "Hide on this and all items within"
        '
        'TXHideOnThisItemToolStripMenuItem
        '
        Me.TXHideOnThisItemToolStripMenuItem.Name = "TXHideOnThisItemToolStripMenuItem"
        Me.TXHideOnThisItemToolStripMenuItem.Size = New System.Drawing.Size(301, 26)
        Me.TXHideOnThisItemToolStripMenuItem.Text = "Hide on this item only"
        '
        'TXHideOnAllItemsWithinThisToolStripMenuItem
        '
        Me.TXHideOnAllItemsWithinThisToolStripMenuItem.Name = "TXHideOnAllItemsWithinThisToolStripMenuItem"
        Me.TXHideOnAllItemsWithinThisToolStripMenuItem.Size = New System.Drawing.Size(301, 26)
        Me.TXHideOnAllItemsWithinThisToolStripMenuItem.Text = "Hide on all items within this"
        '
        'AssetDataToolStripMenuItem
        '
        Me.AssetDataToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ADShowForThisAndAllItemsWithinToolStripMenuItem, Me.ADShowForThisItemToolStripMenuItem, Me.ADShowForAllItemsWithinToolStripMenuItem, Me.ToolStripMenuItem5, Me.ADHideForThisAndAllItemsWithinToolStripMenuItem, Me.ADHideForThisItemToolStripMenuItem, Me.ADHideForAllItemsWithinToolStripMenuItem})
        Me.AssetDataToolStripMenuItem.Name = "AssetDataToolStripMenuItem"
        Me.AssetDataToolStripMenuItem.Size = New System.Drawing.Size(220, 26)
        Me.AssetDataToolStripMenuItem.Text = "Asset Data"
        '
        'ADShowForThisAndAllItemsWithinToolStripMenuItem
        '
        Me.ADShowForThisAndAllItemsWithinToolStripMenuItem.Name = "ADShowForThisAndAllItemsWithinToolStripMenuItem"
        Me.ADShowForThisAndAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(303, 26)
        Me.ADShowForThisAndAllItemsWithinToolStripMenuItem.Text = "Show for this and all items within"
        '
        'ADShowForThisItemToolStripMenuItem
        '
        Me.ADShowForThisItemToolStripMenuItem.Name = "ADShowForThisItemToolStripMenuItem"
        Me.ADShowForThisItemToolStripMenuItem.Size = New System.Drawing.Size(303, 26)
        Me.ADShowForThisItemToolStripMenuItem.Text = "Show for this item only"
        '
        'ADShowForAllItemsWithinToolStripMenuItem
        '
        Me.ADShowForAllItemsWithinToolStripMenuItem.Name = "ADShowForAllItemsWithinToolStripMenuItem"
        Me.ADShowForAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(303, 26)
        Me.ADShowForAllItemsWithinToolStripMenuItem.Text = "Show for all items within"
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(300, 6)
        '
        'ADHideForThisAndAllItemsWithinToolStripMenuItem
        '
        Me.ADHideForThisAndAllItemsWithinToolStripMenuItem.Name = "ADHideForThisAndAllItemsWithinToolStripMenuItem"
        Me.ADHideForThisAndAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(303, 26)
        Me.ADHideForThisAndAllItemsWithinToolStripMenuItem.Text = "Hide for this and all items within"
        '
        'ADHideForThisItemToolStripMenuItem
        '
        Me.ADHideForThisItemToolStripMenuItem.Name = "ADHideForThisItemToolStripMenuItem"
        Me.ADHideForThisItemToolStripMenuItem.Size = New System.Drawing.Size(303, 26)
        Me.ADHideForThisItemToolStripMenuItem.Text = "Hide for this item only"
        '
        'ADHideForAllItemsWithinToolStripMenuItem
        '
        Me.ADHideForAllItemsWithinToolStripMenuItem.Name = "ADHideForAllItemsWithinToolStripMenuItem"
        Me.ADHideForAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(303, 26)
        Me.ADHideForAllItemsWithinToolStripMenuItem.Text = "Hide for all items within"
        '
        'ToolStripMenuItem7
        '
        Me.ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        Me.ToolStripMenuItem7.Size = New System.Drawing.Size(217, 6)
        '
        'DisplayAssetNameToolStripMenuItem
        '
        Me.DisplayAssetNameToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DANIncludeForThisAndAllItemsWithinToolStripMenuItem, Me.DANIncludeForThisItemToolStripMenuItem, Me.DANIncludeForAllItemsWithinToolStripMenuItem, Me.ToolStripMenuItem9, Me.DANExcludeForThisAndAllItemsWithinToolStripMenuItem, Me.DANExcludeForThisItemOnlyToolStripMenuItem, Me.DANExcludeForAllItemsWithinToolStripMenuItem})
        Me.DisplayAssetNameToolStripMenuItem.Name = "DisplayAssetNameToolStripMenuItem"
        Me.DisplayAssetNameToolStripMenuItem.Size = New System.Drawing.Size(220, 26)
        Me.DisplayAssetNameToolStripMenuItem.Text = "Display Asset Name"
        '
        'DANIncludeForThisAndAllItemsWithinToolStripMenuItem
        '
        Me.DANIncludeForThisAndAllItemsWithinToolStripMenuItem.Name = "DANIncludeForThisAndAllItemsWithinToolStripMenuItem"
        Me.DANIncludeForThisAndAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(318, 26)
        Me.DANIncludeForThisAndAllItemsWithinToolStripMenuItem.Text = "Include for this and all items within"
        '
        'DANIncludeForThisItemToolStripMenuItem
        '
        Me.DANIncludeForThisItemToolStripMenuItem.Name = "DANIncludeForThisItemToolStripMenuItem"
        Me.DANIncludeForThisItemToolStripMenuItem.Size = New System.Drawing.Size(318, 26)
        Me.DANIncludeForThisItemToolStripMenuItem.Text = "Include for this item only"
        '
        'DANIncludeForAllItemsWithinToolStripMenuItem
        '
        Me.DANIncludeForAllItemsWithinToolStripMenuItem.Name = "DANIncludeForAllItemsWithinToolStripMenuItem"
        Me.DANIncludeForAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(318, 26)
        Me.DANIncludeForAllItemsWithinToolStripMenuItem.Text = "Include for all items within"
        '
        'ToolStripMenuItem9
        '
        Me.ToolStripMenuItem9.Name = "ToolStripMenuItem9"
        Me.ToolStripMenuItem9.Size = New System.Drawing.Size(315, 6)
        '
        'DANExcludeForThisAndAllItemsWithinToolStripMenuItem
        '
        Me.DANExcludeForThisAndAllItemsWithinToolStripMenuItem.Name = "DANExcludeForThisAndAllItemsWithinToolStripMenuItem"
        Me.DANExcludeForThisAndAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(318, 26)
        Me.DANExcludeForThisAndAllItemsWithinToolStripMenuItem.Text = "Exclude for this and all items within"
        '
        'DANExcludeForThisItemOnlyToolStripMenuItem
        '
        Me.DANExcludeForThisItemOnlyToolStripMenuItem.Name = "DANExcludeForThisItemOnlyToolStripMenuItem"
        Me.DANExcludeForThisItemOnlyToolStripMenuItem.Size = New System.Drawing.Size(318, 26)
        Me.DANExcludeForThisItemOnlyToolStripMenuItem.Text = "Exclude for this item only"
        '
        'DANExcludeForAllItemsWithinToolStripMenuItem
        '
        Me.DANExcludeForAllItemsWithinToolStripMenuItem.Name = "DANExcludeForAllItemsWithinToolStripMenuItem"
        Me.DANExcludeForAllItemsWithinToolStripMenuItem.Size = New System.Drawing.Size(318, 26)
        Me.DANExcludeForAllItemsWithinToolStripMenuItem.Text = "Exclude for all items within"
        '
        'DisplayPartNumberToolStripMenuItem
        '
        Me.DisplayPartNumberToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1, Me.DPAIncludeForThisItemOnlyToolStripMenuItem, Me.DPAIncludeForAllItemsWithinToolStripMenuItem1, Me.ToolStripMenuItem10, Me.DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1, Me.DPAExcludeForThisItemOnlyToolStripMenuItem1, Me.DPAExcludeForAllItemsWithinToolStripMenuItem1})
        Me.DisplayPartNumberToolStripMenuItem.Name = "DisplayPartNumberToolStripMenuItem"
        Me.DisplayPartNumberToolStripMenuItem.Size = New System.Drawing.Size(220, 26)
        Me.DisplayPartNumberToolStripMenuItem.Text = "Display Part Number"
        '
        'DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1
        '
        Me.DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1.Name = "DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1"
        Me.DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1.Size = New System.Drawing.Size(318, 26)
        Me.DPAIncludeForThisAndAllItemsWithinToolStripMenuItem1.Text = "Include for this and all items within"
        '
        'DPAIncludeForThisItemOnlyToolStripMenuItem
        '
        Me.DPAIncludeForThisItemOnlyToolStripMenuItem.Name = "DPAIncludeForThisItemOnlyToolStripMenuItem"
        Me.DPAIncludeForThisItemOnlyToolStripMenuItem.Size = New System.Drawing.Size(318, 26)
        Me.DPAIncludeForThisItemOnlyToolStripMenuItem.Text = "Include for this item only"
        '
        'DPAIncludeForAllItemsWithinToolStripMenuItem1
        '
        Me.DPAIncludeForAllItemsWithinToolStripMenuItem1.Name = "DPAIncludeForAllItemsWithinToolStripMenuItem1"
        Me.DPAIncludeForAllItemsWithinToolStripMenuItem1.Size = New System.Drawing.Size(318, 26)
        Me.DPAIncludeForAllItemsWithinToolStripMenuItem1.Text = "Include for all items within"
        '
        'ToolStripMenuItem10
        '
        Me.ToolStripMenuItem10.Name = "ToolStripMenuItem10"
        Me.ToolStripMenuItem10.Size = New System.Drawing.Size(315, 6)
        '
        'DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1
        '
        Me.DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1.Name = "DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1"
        Me.DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1.Size = New System.Drawing.Size(318, 26)
        Me.DPAExcludeForThisAndAllItemsWithinToolStripMenuItem1.Text = "Exclude for this and all items within"
        '
        'DPAExcludeForThisItemOnlyToolStripMenuItem1
        '
        Me.DPAExcludeForThisItemOnlyToolStripMenuItem1.Name = "DPAExcludeForThisItemOnlyToolStripMenuItem1"
        Me.DPAExcludeForThisItemOnlyToolStripMenuItem1.Size = New System.Drawing.Size(318, 26)
        Me.DPAExcludeForThisItemOnlyToolStripMenuItem1.Text = "Exclude for this item only"
        '
        'DPAExcludeForAllItemsWithinToolStripMenuItem1
        '
        Me.DPAExcludeForAllItemsWithinToolStripMenuItem1.Name = "DPAExcludeForAllItemsWithinToolStripMenuItem1"
        Me.DPAExcludeForAllItemsWithinToolStripMenuItem1.Size = New System.Drawing.Size(318, 26)
        Me.DPAExcludeForAllItemsWithinToolStripMenuItem1.Text = "Exclude for all items within"
        '
        'ToolStripMenuItem8
        '
        Me.ToolStripMenuItem8.Name = "ToolStripMenuItem8"
        Me.ToolStripMenuItem8.Size = New System.Drawing.Size(217, 6)
        '
        'HelpToolStripMenuItem1
        '
        Me.HelpToolStripMenuItem1.Name = "HelpToolStripMenuItem1"
        Me.HelpToolStripMenuItem1.Size = New System.Drawing.Size(220, 26)
        Me.HelpToolStripMenuItem1.Text = "Help"
        '
        'imlExplorer
        '
        Me.imlExplorer.ImageStream = CType(resources.GetObject("imlExplorer.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlExplorer.TransparentColor = System.Drawing.Color.Black
        Me.imlExplorer.Images.SetKeyName(0, "book_active_directory.bmp")
        Me.imlExplorer.Images.SetKeyName(1, "Document.bmp")
        Me.imlExplorer.Images.SetKeyName(2, "FormRunHS.BMP")
        Me.imlExplorer.Images.SetKeyName(3, "DoubleRightArrowHS.bmp")
        Me.imlExplorer.Images.SetKeyName(4, "DataContainer_MoveNextHS.bmp")
        Me.imlExplorer.Images.SetKeyName(5, "ThumbnailLoading.bmp")
        '
        'MenuStripDocument
        '
        Me.MenuStripDocument.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStripDocument.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExplorerToolStripMenuItem, Me.ExportToolStripMenuItem})
        Me.MenuStripDocument.Location = New System.Drawing.Point(0, 0)
        Me.MenuStripDocument.Name = "MenuStripDocument"
        Me.MenuStripDocument.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MenuStripDocument.Size = New System.Drawing.Size(429, 28)
        Me.MenuStripDocument.TabIndex = 1
        Me.MenuStripDocument.Text = "MenuStrip1"
        '
        'ExplorerToolStripMenuItem
        '
        Me.ExplorerToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowToolStripMenuItem1, Me.RefreshToolStripMenuItem2})
        Me.ExplorerToolStripMenuItem.Name = "ExplorerToolStripMenuItem"
        Me.ExplorerToolStripMenuItem.Size = New System.Drawing.Size(76, 24)
        Me.ExplorerToolStripMenuItem.Text = "Explorer"
        '
        'ShowToolStripMenuItem1
        '
        Me.ShowToolStripMenuItem1.Name = "ShowToolStripMenuItem1"
        Me.ShowToolStripMenuItem1.Size = New System.Drawing.Size(133, 26)
        Me.ShowToolStripMenuItem1.Text = "Show"
        '
        'RefreshToolStripMenuItem2
        '
        Me.RefreshToolStripMenuItem2.Name = "RefreshToolStripMenuItem2"
        Me.RefreshToolStripMenuItem2.Size = New System.Drawing.Size(133, 26)
        Me.RefreshToolStripMenuItem2.Text = "Refresh"
        '
        'ExportToolStripMenuItem
        '
        Me.ExportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToExcelToolStripMenuItem, Me.ToClipboardToolStripMenuItem})
        Me.ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        Me.ExportToolStripMenuItem.Size = New System.Drawing.Size(64, 24)
        Me.ExportToolStripMenuItem.Text = "Export"
        '
        'ToExcelToolStripMenuItem
        '
        Me.ToExcelToolStripMenuItem.Name = "ToExcelToolStripMenuItem"
        Me.ToExcelToolStripMenuItem.Size = New System.Drawing.Size(168, 26)
        Me.ToExcelToolStripMenuItem.Text = "To Excel..."
        '
        'ToClipboardToolStripMenuItem
        '
        Me.ToClipboardToolStripMenuItem.Name = "ToClipboardToolStripMenuItem"
        Me.ToClipboardToolStripMenuItem.Size = New System.Drawing.Size(168, 26)
        Me.ToClipboardToolStripMenuItem.Text = "To clipboard"
        '
        'ListViewBOM
        '
        Me.ListViewBOM.ContextMenuStrip = Me.ContextMenuStripBOM
        Me.ListViewBOM.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewBOM.Location = New System.Drawing.Point(0, 0)
        Me.ListViewBOM.Margin = New System.Windows.Forms.Padding(4)
        Me.ListViewBOM.Name = "ListViewBOM"
        Me.ListViewBOM.Size = New System.Drawing.Size(429, 181)
        Me.ListViewBOM.TabIndex = 0
        Me.ListViewBOM.UseCompatibleStateImageBehavior = False
        '
        'ContextMenuStripBOM
        '
        Me.ContextMenuStripBOM.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStripBOM.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportToExcelToolStripMenuItem, Me.CopyToClipboardToolStripMenuItem, Me.ToolStripMenuItem3, Me.HelpToolStripMenuItem2})
        Me.ContextMenuStripBOM.Name = "ContextMenuStripBOM"
        Me.ContextMenuStripBOM.Size = New System.Drawing.Size(205, 88)
        '
        'ExportToExcelToolStripMenuItem
        '
        Me.ExportToExcelToolStripMenuItem.Name = "ExportToExcelToolStripMenuItem"
        Me.ExportToExcelToolStripMenuItem.Size = New System.Drawing.Size(204, 26)
        Me.ExportToExcelToolStripMenuItem.Text = "Export to Excel..."
        '
        'CopyToClipboardToolStripMenuItem
        '
        Me.CopyToClipboardToolStripMenuItem.Name = "CopyToClipboardToolStripMenuItem"
        Me.CopyToClipboardToolStripMenuItem.Size = New System.Drawing.Size(204, 26)
        Me.CopyToClipboardToolStripMenuItem.Text = "Copy to clipboard"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(201, 6)
        '
        'HelpToolStripMenuItem2
        '
        Me.HelpToolStripMenuItem2.Name = "HelpToolStripMenuItem2"
        Me.HelpToolStripMenuItem2.Size = New System.Drawing.Size(204, 26)
        Me.HelpToolStripMenuItem2.Text = "Help"
        '
        'tpgOptions
        '
        Me.tpgOptions.Controls.Add(Me.tlpOptions)
        Me.tpgOptions.Location = New System.Drawing.Point(4, 25)
        Me.tpgOptions.Margin = New System.Windows.Forms.Padding(4)
        Me.tpgOptions.Name = "tpgOptions"
        Me.tpgOptions.Padding = New System.Windows.Forms.Padding(4)
        Me.tpgOptions.Size = New System.Drawing.Size(437, 490)
        Me.tpgOptions.TabIndex = 2
        Me.tpgOptions.Text = "Options"
        Me.tpgOptions.UseVisualStyleBackColor = True
        '
        'tlpOptions
        '
        Me.tlpOptions.ColumnCount = 3
        Me.tlpOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23.70371!))
        Me.tlpOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 42.96296!))
        Me.tlpOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlpOptions.Controls.Add(Me.ListViewSelection, 0, 2)
        Me.tlpOptions.Controls.Add(Me.CountryCombo, 1, 0)
        Me.tlpOptions.Controls.Add(Me.lblCountry, 0, 0)
        Me.tlpOptions.Controls.Add(Me.GotoWebButton, 2, 0)
        Me.tlpOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpOptions.Location = New System.Drawing.Point(4, 4)
        Me.tlpOptions.Margin = New System.Windows.Forms.Padding(4)
        Me.tlpOptions.Name = "tlpOptions"
        Me.tlpOptions.RowCount = 3
        Me.tlpOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tlpOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tlpOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpOptions.Size = New System.Drawing.Size(429, 482)
        Me.tlpOptions.TabIndex = 0
        '
        'ListViewSelection
        '
        Me.ListViewSelection.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2})
        Me.ListViewSelection.Location = New System.Drawing.Point(4, 68)
        Me.ListViewSelection.Margin = New System.Windows.Forms.Padding(4)
        Me.ListViewSelection.Name = "ListViewSelection"
        Me.ListViewSelection.Size = New System.Drawing.Size(91, 112)
        Me.ListViewSelection.TabIndex = 6
        Me.ListViewSelection.UseCompatibleStateImageBehavior = False
        Me.ListViewSelection.View = System.Windows.Forms.View.Details
        Me.ListViewSelection.Visible = False
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Item"
        Me.ColumnHeader2.Width = 184
        '
        'CountryCombo
        '
        Me.CountryCombo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CountryCombo.FormattingEnabled = True
        Me.CountryCombo.Location = New System.Drawing.Point(105, 4)
        Me.CountryCombo.Margin = New System.Windows.Forms.Padding(4)
        Me.CountryCombo.Name = "CountryCombo"
        Me.CountryCombo.Size = New System.Drawing.Size(176, 24)
        Me.CountryCombo.TabIndex = 3
        '
        'lblCountry
        '
        Me.lblCountry.AutoSize = True
        Me.lblCountry.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCountry.Location = New System.Drawing.Point(4, 0)
        Me.lblCountry.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCountry.Name = "lblCountry"
        Me.lblCountry.Size = New System.Drawing.Size(93, 32)
        Me.lblCountry.TabIndex = 4
        Me.lblCountry.Text = "Default Country"
        '
        'GotoWebButton
        '
        Me.GotoWebButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GotoWebButton.Location = New System.Drawing.Point(285, 0)
        Me.GotoWebButton.Margin = New System.Windows.Forms.Padding(0)
        Me.GotoWebButton.Name = "GotoWebButton"
        Me.GotoWebButton.Size = New System.Drawing.Size(144, 32)
        Me.GotoWebButton.TabIndex = 5
        Me.GotoWebButton.Text = "Visit Web"
        Me.GotoWebButton.UseVisualStyleBackColor = True
        '
        'nicAnchorBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(445, 519)
        Me.Controls.Add(Me.tbcMain)
        Me.MainMenuStrip = Me.MenuStripDocument
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "nicAnchorBar"
        Me.Text = "NCS Diagrammer"
        Me.tbcMain.ResumeLayout(False)
        Me.tpgSearch.ResumeLayout(False)
        Me.tlpCriteria.ResumeLayout(False)
        Me.tlpCriteria.PerformLayout()
        Me.spcResult.Panel1.ResumeLayout(False)
        Me.spcResult.Panel2.ResumeLayout(False)
        CType(Me.spcResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spcResult.ResumeLayout(False)
        Me.TabControlResults.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TableLayoutPanelImage.ResumeLayout(False)
        Me.TableLayoutPanelImage.PerformLayout()
        CType(Me.pcbResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpgSelector.ResumeLayout(False)
        Me.spcSelector.Panel1.ResumeLayout(False)
        Me.spcSelector.Panel2.ResumeLayout(False)
        CType(Me.spcSelector, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spcSelector.ResumeLayout(False)
        Me.cmsSelector.ResumeLayout(False)
        Me.spcDetail.Panel1.ResumeLayout(False)
        Me.spcDetail.Panel2.ResumeLayout(False)
        CType(Me.spcDetail, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spcDetail.ResumeLayout(False)
        Me.tlpProductSelectorImage.ResumeLayout(False)
        Me.tlpProductSelectorImage.PerformLayout()
        CType(Me.pcbPoduct, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpgExplorer.ResumeLayout(False)
        Me.spcDocument.Panel1.ResumeLayout(False)
        Me.spcDocument.Panel1.PerformLayout()
        Me.spcDocument.Panel2.ResumeLayout(False)
        CType(Me.spcDocument, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spcDocument.ResumeLayout(False)
        Me.cmsExplorer.ResumeLayout(False)
        Me.MenuStripDocument.ResumeLayout(False)
        Me.MenuStripDocument.PerformLayout()
        Me.ContextMenuStripBOM.ResumeLayout(False)
        Me.tpgOptions.ResumeLayout(False)
        Me.tlpOptions.ResumeLayout(False)
        Me.tlpOptions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
