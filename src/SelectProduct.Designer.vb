<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectProduct
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectProduct))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.lsvResults = New System.Windows.Forms.ListView()
        Me.imlSelector = New System.Windows.Forms.ImageList(Me.components)
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.prgResult = New System.Windows.Forms.PropertyGrid()
        Me.tlpResult = New System.Windows.Forms.TableLayoutPanel()
        Me.pcbResult = New System.Windows.Forms.PictureBox()
        Me.CheckBoxZoomResult = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.tlpResult.SuspendLayout()
        CType(Me.pcbResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.SplitContainer1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 1, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(904, 341)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(811, 310)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(89, 27)
        Me.OK_Button.TabIndex = 9
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(4, 310)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(89, 27)
        Me.Cancel_Button.TabIndex = 10
        Me.Cancel_Button.Text = "Cancel"
        '
        'SplitContainer1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.SplitContainer1, 3)
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lsvResults)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(898, 300)
        Me.SplitContainer1.SplitterDistance = 644
        Me.SplitContainer1.TabIndex = 11
        '
        'lsvResults
        '
        Me.lsvResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvResults.HideSelection = False
        Me.lsvResults.LargeImageList = Me.imlSelector
        Me.lsvResults.Location = New System.Drawing.Point(0, 0)
        Me.lsvResults.MultiSelect = False
        Me.lsvResults.Name = "lsvResults"
        Me.lsvResults.Size = New System.Drawing.Size(644, 300)
        Me.lsvResults.SmallImageList = Me.imlSelector
        Me.lsvResults.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvResults.TabIndex = 7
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
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.prgResult)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.tlpResult)
        Me.SplitContainer2.Size = New System.Drawing.Size(250, 300)
        Me.SplitContainer2.SplitterDistance = 185
        Me.SplitContainer2.TabIndex = 0
        '
        'prgResult
        '
        Me.prgResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.prgResult.Location = New System.Drawing.Point(0, 0)
        Me.prgResult.Name = "prgResult"
        Me.prgResult.Size = New System.Drawing.Size(250, 185)
        Me.prgResult.TabIndex = 8
        '
        'tlpResult
        '
        Me.tlpResult.ColumnCount = 2
        Me.tlpResult.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpResult.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpResult.Controls.Add(Me.pcbResult, 0, 1)
        Me.tlpResult.Controls.Add(Me.CheckBoxZoomResult, 0, 0)
        Me.tlpResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpResult.Location = New System.Drawing.Point(0, 0)
        Me.tlpResult.Margin = New System.Windows.Forms.Padding(4)
        Me.tlpResult.Name = "tlpResult"
        Me.tlpResult.RowCount = 2
        Me.tlpResult.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 39.0!))
        Me.tlpResult.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpResult.Size = New System.Drawing.Size(250, 111)
        Me.tlpResult.TabIndex = 3
        '
        'pcbResult
        '
        Me.pcbResult.BackColor = System.Drawing.Color.WhiteSmoke
        Me.tlpResult.SetColumnSpan(Me.pcbResult, 2)
        Me.pcbResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcbResult.Location = New System.Drawing.Point(4, 43)
        Me.pcbResult.Margin = New System.Windows.Forms.Padding(4)
        Me.pcbResult.Name = "pcbResult"
        Me.pcbResult.Size = New System.Drawing.Size(242, 64)
        Me.pcbResult.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pcbResult.TabIndex = 0
        Me.pcbResult.TabStop = False
        '
        'CheckBoxZoomResult
        '
        Me.CheckBoxZoomResult.AutoSize = True
        Me.CheckBoxZoomResult.Checked = True
        Me.CheckBoxZoomResult.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tlpResult.SetColumnSpan(Me.CheckBoxZoomResult, 2)
        Me.CheckBoxZoomResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckBoxZoomResult.Location = New System.Drawing.Point(4, 4)
        Me.CheckBoxZoomResult.Margin = New System.Windows.Forms.Padding(4)
        Me.CheckBoxZoomResult.Name = "CheckBoxZoomResult"
        Me.CheckBoxZoomResult.Size = New System.Drawing.Size(242, 31)
        Me.CheckBoxZoomResult.TabIndex = 1
        Me.CheckBoxZoomResult.Text = "Zoom image ?"
        Me.CheckBoxZoomResult.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.NumericUpDown1)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(103, 309)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(698, 29)
        Me.Panel1.TabIndex = 12
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NumericUpDown1.Location = New System.Drawing.Point(631, 6)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {48, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(67, 22)
        Me.NumericUpDown1.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(533, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(81, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "How many?"
        '
        'SelectProduct
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(904, 341)
        Me.ControlBox = False
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "SelectProduct"
        Me.Text = "Select an item to add"
        Me.TopMost = True
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.tlpResult.ResumeLayout(False)
        Me.tlpResult.PerformLayout()
        CType(Me.pcbResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lsvResults As System.Windows.Forms.ListView
    Friend WithEvents imlSelector As System.Windows.Forms.ImageList
    Friend WithEvents prgResult As System.Windows.Forms.PropertyGrid
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents tlpResult As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pcbResult As System.Windows.Forms.PictureBox
    Friend WithEvents CheckBoxZoomResult As System.Windows.Forms.CheckBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
End Class
